// Part of the Interop_DfuSe stand-in: a device in DFU mode on the simulated USB bus, with its memory.
using System;
using System.Collections.Generic;

namespace Interop_DfuSe
{
    public class DfuDevice
    {
        /// <summary>The devices plugged in and in DFU mode.</summary>
        public static readonly List<DfuDevice> Bus = new List<DfuDevice>();

        public DfuDevice(string vid, string pid, Guid interfaceGuid)
        {
            Vid = vid;
            Pid = pid;
            InterfaceGuid = interfaceGuid;
        }

        public string Vid { get; private set; }
        public string Pid { get; private set; }
        public Guid InterfaceGuid { get; private set; }

        /// <summary>Memory: byte by address.</summary>
        public SortedDictionary<uint, byte> Memory { get; } = new SortedDictionary<uint, byte>();
    }
}
