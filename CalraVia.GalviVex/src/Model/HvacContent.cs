/*
 * Content for HVAC address entities, carrying the keys of the area and device-address fields, plus
 * static helpers that join and split an address of the form #area#device.
 */
using System;

namespace CalraVia.GalviVex.Model
{
	internal class HvacContent : GenericContent
	{
		internal HvacContent(ModelEntityType entityType) : base(entityType)
		{
		}
		
		internal HvacContent(): this(ModelEntityType.HVACAddress)
		{
		}

        internal string AreaKey
        {
            get;
            set;
        }

        internal string DeviceAddressKey
        {
            get;
            set;
        }

		override internal Content Clone()
		{
            // The parameterless constructor gives the clone the HVACAddress type.
            HvacContent clonedContent = new HvacContent();
            this.CloneCommonFields(clonedContent);
            clonedContent.DeviceAddressKey = this.DeviceAddressKey;
            clonedContent.AreaKey = this.AreaKey;

            return clonedContent;
		}
		
		/// <summary>
		/// Example: area "A1" and device "5" give "#A1#5"; a null or empty part gives false and a
		/// null address.
		/// </summary>
		internal static bool CreateHvacAddress(string area, string deviceAddress, out string hvacAddress)
		{
			if (string.IsNullOrEmpty(area) || string.IsNullOrEmpty(deviceAddress))
			{
				hvacAddress = null;
				return false;
			}
			
			hvacAddress = string.Format("#{0}#{1}", area, deviceAddress);
			
			return true;
		}
		
		internal static bool SplitHvacAddress(string hvacAddress, out string area, out string deviceAddress)
		{
			deviceAddress = area = null;
			if (string.IsNullOrEmpty(hvacAddress))
			{
				return false;
			}
			
			// The leading '#' yields an empty first element, so a valid address splits into
			// exactly three parts; a part containing '#' makes more and is rejected.
			string[] a = hvacAddress.Split(new char[] { '#' });
			if (a.Length != 3)
			{
				return false;
			}
			
			area = a[1];
			deviceAddress = a[2];
			
			return true;
		}
	}
}
