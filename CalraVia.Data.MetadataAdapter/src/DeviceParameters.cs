/*
 * Reads device, item and parameter rows through the entity collections and turns them into ItemMC
 * and Parameters objects for the device interface. GetDeviceItem and GetItemParameters share one
 * grouping pass. It walks the item parameter rows in order and starts a new Parameters group each
 * time the (fw_version, fw_release) pair differs from the previous row. GetParametersByDevice
 * instead fills a single Parameters for an item and firmware pair the caller already knows. Each
 * method passes a BTException through and wraps any other exception in a BTException that names
 * the operation.
 */
using System;
using System.Collections.Generic;
using CalraVia.Data.DeviceIntManager;
using CyneVex;
using CalraVia.Core.Exceptions;
using CalraVia.Data.ESMetadata;
using CalraVia.Data.ESMetadataHelpers;


namespace CalraVia.Data.MetadataAdapter
{
    public class DeviceParameters : CalraVia.Data.DeviceIntManager.IDeviceParameters
    {
        /// <summary>
        /// Get the association between parameters and Device's Item
        /// </summary>
        /// <param name="Id_Device">The identifier of the device</param>
        /// <returns>The item associated to the device</returns>
        public ItemMC GetDeviceItem(int Id_Device)
        {
                try
                {
                // Returned as is when the device is not found or has no item, so callers get an
                // ItemMC with default fields rather than null.
                ItemMC d = new ItemMC();

                En_Device device = new En_Device();
                if (device.LoadByPrimaryKey(Id_Device))
                {
                    if (device.Id_Item.HasValue)
                    {
                        En_ItemCollection coll = new En_ItemCollection();
                        if (coll.LoadItemParameters(device.Id_Item.Value))
                        {
                            // The item-level fields repeat on every parameter row, so the first
                            // row supplies them. Null integer columns become 0 here, unlike the -1
                            // that MDUtils gives for parameter columns.
                            d.id_item = coll[0].Id_Item ?? default(int);
                            d.desc = coll[0].Descr;
                            d.slots = coll[0].Slots ?? default(int);
                            d.multi_item = coll[0].Multi_Item ?? default(int);
                            d.brand_name = coll[0].Brand_Name;
                            d.line_name = coll[0].Line_Name;
                            d.modobj = coll[0].Modobj ?? default(int);

                            Parameters p = null;
                            Parameter p1 = null;
                            // fw and fwr hold the firmware pair of the group that p is filling,
                            // and p1 is the parameter built from the current row.
                            int fw = -1, fwr = -1;
                            foreach (En_Item par in coll)
                            {
                                // A new group opens whenever this row's pair differs from the last
                                // one, so rows sharing a pair form one group only if they are
                                // adjacent. Example: rows (1,0,a), (1,0,b), (1,2,c) give two
                                // Parameters, (1,0) holding a and b, then (1,2) holding c.
                                if (fw != MDUtils.GetIntValue(par.GetColumn("fw_version"))
                                    || fwr != MDUtils.GetIntValue(par.GetColumn("fw_release")))
                                {
                                    // A finished group is added only when the next one starts.
                                    if (p != null)
                                        d.AddParameter(p);

                                    p = new Parameters();
                                    p.FwVersion = MDUtils.GetIntValue(par.GetColumn("fw_version"));
                                    p.FwRelease= MDUtils.GetIntValue(par.GetColumn("fw_release"));
                                    fw = p.FwVersion;
                                    fwr = p.FwRelease;
                                    p1 = new Parameter();
                                    p1.IdParameter = MDUtils.GetIntValue(par.GetColumn("id_parameters"));
                                    p1.Path = MDUtils.GetStringValue(par.GetColumn("path"));
                                    p1.Type = MDUtils.GetIntValue(par.GetColumn("type"));
                                    p.AddParameter(p1);
                                }
                                else
                                {
                                    // The row has the same firmware pair as the previous one, so
                                    // its parameter joins the open group.
                                    p1 = new Parameter();
                                    p1.IdParameter = MDUtils.GetIntValue(par.GetColumn("id_parameters"));
                                    p1.Path = MDUtils.GetStringValue(par.GetColumn("path"));
                                    p1.Type = MDUtils.GetIntValue(par.GetColumn("type"));
                                    p.AddParameter(p1);
                                }
                            }
                            // Flushes the last group, which no pair change inside the loop would
                            // add.
                            d.AddParameter(p);
                        }
                    }
                }

                return d;
                }
                catch (Exception ex)
                {
                    // A BTException is rethrown unchanged so an inner failure keeps its own
                    // message; anything else is wrapped with the operation name.
                    throw (ex is BTException) ? ex : new BTException("Unable to GetDeviceItem", ex);
                }
        }

        /// <summary>
        /// Runs the same consecutive-pair grouping as GetDeviceItem directly on an item id, without
        /// loading a device. Returns an empty list when the item's parameter rows do not load.
        /// </summary>
        public List<Parameters> GetItemParameters(int Id_Item)
        {
            try
            {
                List<Parameters> parameters = new List<Parameters>();
                En_ItemCollection coll = new En_ItemCollection();
                if (coll.LoadItemParameters(Id_Item))
                {
                    Parameters p = null;
                    Parameter p1 = null;
                    int fw = -1, fwr = -1;
                    foreach (En_Item par in coll)
                    {
                        if (fw != MDUtils.GetIntValue(par.GetColumn("fw_version"))
                            || fwr != MDUtils.GetIntValue(par.GetColumn("fw_release")))
                        {
                            if (p != null)
                                parameters.Add(p);

                            p = new Parameters();
                            p.FwVersion = MDUtils.GetIntValue(par.GetColumn("fw_version"));
                            p.FwRelease = MDUtils.GetIntValue(par.GetColumn("fw_release"));
                            fw = p.FwVersion;
                            fwr = p.FwRelease;
                            p1 = new Parameter();
                            p1.IdParameter = MDUtils.GetIntValue(par.GetColumn("id_parameters"));
                            p1.Path = MDUtils.GetStringValue(par.GetColumn("path"));
                            p1.Type = MDUtils.GetIntValue(par.GetColumn("type"));
                            p.AddParameter(p1);
                        }
                        else
                        {
                            p1 = new Parameter();
                            p1.IdParameter = MDUtils.GetIntValue(par.GetColumn("id_parameters"));
                            p1.Path = MDUtils.GetStringValue(par.GetColumn("path"));
                            p1.Type = MDUtils.GetIntValue(par.GetColumn("type"));
                            p.AddParameter(p1);
                        }
                    }
                    // Adds the group still open when the loop ends.
                    parameters.Add(p);
                }
                return parameters;
            }
            catch (Exception ex)
            {
                throw (ex is BTException) ? ex : new BTException("Unable to GetItemParameters", ex);
            }

        }

        /// <summary>
        /// Builds one Parameters whose ItemCode and firmware pair come from the arguments, not from
        /// the rows; the query also filters by brand and line. When nothing loads, the caller gets
        /// that header with no parameters.
        /// </summary>
        public static Parameters GetParametersByDevice(int idItem, int fwV, int fwR, int brand, int line)
        {
            try
            {
                Parameters par = new Parameters();
                par.ItemCode = idItem;
                par.FwRelease = fwR;
                par.FwVersion = fwV; 
                
                En_ParametersCollection es_devicePar = new En_ParametersCollection();
                if (es_devicePar.LoadParametersByDevice(idItem, fwV, fwR, brand, line))
                {
                    foreach (En_Parameters es_itemPar in es_devicePar)
                    {
                        Parameter p = new Parameter();
                        // Null id or type columns become -1.
                        p.IdParameter = es_itemPar.Id_Parameters ?? -1;
                        p.Path = es_itemPar.Path;
                        p.Type = es_itemPar.Type ?? -1;

                        par.AddParameter(p);
                    }
                }
                return par;
            }
            catch (Exception ex)
            {
                throw (ex is BTException) ? ex : new BTException("Unable to List Device parameters by IdItem", ex);
            }
        }
    }
}
