/*
 * Extends a device type with a device id. Two identifiers are equal only when both the type and
 * the id match, with two null values counting as equal.
 */
using System;
using CalraVia.SVM.Exceptions;
using CalraVia.SVM.Localization;


namespace CalraVia.SVM.Model
{
    /// <summary>
    /// Class that identifies a device in the cable (device type and id)
    /// </summary>
    public class DeviceIdentifier : DeviceTypeIdentifier
    {
        public DeviceIdentifier(string deviceType, string deviceId) : base(deviceType)
        {
            DeviceId = deviceId;
        }

        public String DeviceId { get; set; }

        public override string ToString()
        {
            return DeviceId;
        }

        public override bool Equals(object obj)
        {
            if (!(obj is DeviceIdentifier)) return false;

            var devId = obj as DeviceIdentifier;
            if (!base.Equals(obj)) return false;
            if (devId.DeviceId == null && DeviceId == null) return true;
            if (devId.DeviceId == null || DeviceId == null) return false;

            return (DeviceId.Equals(devId.DeviceId));
        }

        public override int GetHashCode()
        {
            // Hashes by type alone. This stays consistent with Equals because equal identifiers
            // always share a type, but identifiers of one type with different ids share a hash.
            return base.GetHashCode();
        }
    }
}
