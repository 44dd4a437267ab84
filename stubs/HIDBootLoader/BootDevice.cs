// Part of the HIDBootLoader stand-in: a device in HID boot mode on the simulated USB bus, with its program memory.
using System;
using System.Collections.Generic;

namespace HIDBootLoader
{
    public class BootDevice
    {
        /// <summary>The devices plugged in and in boot mode.</summary>
        public static readonly List<BootDevice> Bus = new List<BootDevice>();

        public BootDevice(string vid, string pid, Guid interfaceGuid)
        {
            Vid = vid;
            Pid = pid;
            InterfaceGuid = interfaceGuid;
        }

        public string Vid { get; private set; }
        public string Pid { get; private set; }
        public Guid InterfaceGuid { get; private set; }

        /// <summary>Program memory: byte by address.</summary>
        public SortedDictionary<uint, byte> Memory { get; } = new SortedDictionary<uint, byte>();
    }
}
