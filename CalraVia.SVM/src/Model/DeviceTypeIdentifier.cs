/*
 * Wraps a device type string and gives it value equality, so instances can serve as dictionary
 * keys, as in Localize. Equality is an ordinal, case-sensitive comparison of DeviceType, and two
 * null types are equal.
 */
using System;
using System.Collections.Generic;

namespace CalraVia.SVM.Model
{
    /// <summary>
    /// Class that identifies a device in the cable (device type only)
    /// </summary>
    public class DeviceTypeIdentifier
    {
        public DeviceTypeIdentifier()
        {
            DeviceType = null;
        }

        public DeviceTypeIdentifier(string deviceType)
        {
            DeviceType = deviceType;
        }

        public String DeviceType { get; set; }

        public override string ToString()
        {
            return DeviceType;
        }

        public override bool Equals(object obj)
        {
            // Accepts any DeviceTypeIdentifier, including a DeviceIdentifier, and ignores its
            // DeviceId. DeviceIdentifier.Equals instead rejects a plain DeviceTypeIdentifier.
            if (!(obj is DeviceTypeIdentifier)) return false;

            var devTypeId = obj as DeviceTypeIdentifier;
            if (devTypeId.DeviceType == null && DeviceType == null) return true;
            if (devTypeId.DeviceType == null || DeviceType == null) return false;

            return (DeviceType.Equals(devTypeId.DeviceType));
        }

        public override int GetHashCode()
        {
            // A null type hashes to 0, which keeps the hash consistent with treating two null
            // types as equal.
            return DeviceType == null ? 0 : DeviceType.GetHashCode();
        }

        public class EqualityComparer : IEqualityComparer<DeviceTypeIdentifier>
        {
            bool IEqualityComparer<DeviceTypeIdentifier>.Equals(DeviceTypeIdentifier x, DeviceTypeIdentifier y)
            {
                return x.Equals(y);
            }

            int IEqualityComparer<DeviceTypeIdentifier>.GetHashCode(DeviceTypeIdentifier obj)
            {
                return base.GetHashCode();
            }
        } 
    }
}
