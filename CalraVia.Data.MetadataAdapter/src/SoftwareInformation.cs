/*
 * Reads every software init row into a dictionary keyed by Param and returns an empty dictionary
 * when nothing loads.
 */
using System.Collections.Generic;
using CalraVia.Core.Exceptions;
using CalraVia.Data.DeviceIntManager;
using CyneVex;
using CalraVia.Data.ESMetadata;
using CalraVia.Data.ESMetadataHelpers;

namespace CalraVia.Data.MetadataAdapter
{
    public class SoftwareInformation : CalraVia.Data.DeviceIntManager.ISoftwareInformation
    {
        public Dictionary<string, string> GetSWInit()
        {
            Dictionary<string, string> swMCSetup = new Dictionary<string, string>();

            En_Sw_InitCollection swInitCol = new En_Sw_InitCollection();
            if (swInitCol.LoadAll())
            { 
                foreach (En_Sw_Init swInit in swInitCol)
                {
                    // Dictionary.Add throws ArgumentException if two rows share a Param and
                    // ArgumentNullException on a null Param; nothing here catches either.
                    swMCSetup.Add(swInit.Param, swInit.Value);
                }
            }
            return swMCSetup;
        }
    }
}
