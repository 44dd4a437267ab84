/*
 * Lists the firmware versions stored for an item as CatalogueBTFirmware objects, one per firmware
 * row. An empty list means no rows were loaded, and any failure other than BTException is wrapped
 * in one.
 */
using System;
using System.Collections.Generic;
using CalraVia.Core.Exceptions;
using CalraVia.Data.DeviceIntManager;
using CyneVex;
using CalraVia.Data.ESMetadata;
using CalraVia.Data.ESMetadataHelpers;

namespace CalraVia.Data.MetadataAdapter
{
    public class Firmware
    {

        public static List<CatalogueBTFirmware> GetFirmwareByIdItem(int idItem)
        {
            try
            {
                List<CatalogueBTFirmware> firmwares = new List<CatalogueBTFirmware>();

                En_FirmwareCollection es_Firmwares = new En_FirmwareCollection();
                if (es_Firmwares.LoadByIdItem(idItem))
                {
                    foreach (En_Firmware f in es_Firmwares)
                    {
                        // Null id and version parts become 0, while a null localization level
                        // becomes -1.
                        int id = f.Id_Firmware ?? 0;
                        int fwV = f.Firmware_V?? 0;
                        int fwR = f.Firmware_R?? 0;
                        int fwB = f.Firmware_B?? 0;
                        int locF = f.Localization_Level?? -1;
                        // The item id is taken from the argument, not from the row.
                        firmwares.Add(new CatalogueBTFirmware(id, idItem, fwV, fwR, fwB, locF));
                    }
                }
                return firmwares;
            }
            catch (Exception ex)
            {
                throw (ex is BTException) ? ex : new BTException("Unable to List Firmware by IdItem", ex);
            }
        }
    }
}
