/*
 * Maps device catalogue rows, loaded through EntitySpaces entity classes, into catalogue model
 * objects: CatalogueDeviceMC, CatalogueBTDevice, and the bus, system, family, brand and line
 * lists. GetAllDevices, GetVisibleDevices and GetDependenciesByCode receive one row per device and
 * system. They merge consecutive rows that share an id_device into one device whose system list
 * grows row by row. The two by-system methods instead build one object per row.
 * GetCatalogDeviceFromEnDevice, ParseVisibility, ParseDependent and GetVisibilityValue are the
 * shared conversions: 0/1 flags become booleans, other values throw BTException, and unknown
 * visibility strings become NULL. Every public method rethrows a BTException as raised and wraps
 * any other exception in a BTException that names the method.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using CalraVia.Core.Exceptions;
using CalraVia.Core.Device;
using CalraVia.Data.DeviceIntManager;
using CyneVex;
using CalraVia.Data.ESMetadata;
using EntitySpaces.DynamicQuery;

namespace CalraVia.Data.MetadataAdapter
{
    /// <summary>
    /// Holds no fields, so calls share no state. Each method builds its own collections, queries
    /// and result objects, and calls can be made in any order.
    /// </summary>
    public class Device : IDevice
    {
        #region IDataAdapter members
        #region Gets
        /// <summary>
        /// Gets all the devices
        /// </summary>
        /// <returns></returns>
        public List<CatalogueDeviceMC> GetAllDevices()
        {
            // Returned empty when the load reports no rows.
            List<CatalogueDeviceMC> devicesList = new List<CatalogueDeviceMC>();
            try
            {
                En_DeviceCollection enDeviceCollection = new En_DeviceCollection();
                // Which rows come back is decided by LoadAllDependetFalse. Grouping below compares
                // each id only with the previous row's id, so rows of one device must be adjacent.
                // If one id came back in two separate runs, two device objects would be built for
                // it.
                if (enDeviceCollection.LoadAllDependetFalse())
                {
                    // -1 means no device seen yet, so the first row with a different id always
                    // starts a device. For example, rows (7,A),(7,B),(9,C) give two devices: 7
                    // with systems A and B, and 9 with system C.
                    int prevDevice = -1;
                    CatalogueDeviceMC catDev = null;
                    foreach (En_Device enDevice in enDeviceCollection)
                    {
                        // Rows without an id are skipped silently here, while the other grouping
                        // methods throw on such a row.
                        if (enDevice.Id_Device.HasValue)
                        {
                            //solo il primo element per device, gli altri elementi li devo aggiungere come sistemi al device
                            if (prevDevice != enDevice.Id_Device.Value)
                            {
                                // The new device goes into the list at once. Later rows with the
                                // same id add systems to that same object through catDev, so no
                                // add is needed after the loop. GetCatalogDeviceFromEnDevice
                                // already adds the first row's system.
                                catDev = GetCatalogDeviceFromEnDevice(enDevice);
                                prevDevice = enDevice.Id_Device.Value;
                                devicesList.Add(catDev);
                            }
                            else
                            {
                                // Only the system columns of a repeated row are read. Its device
                                // columns are ignored, so they are taken from the first row of the
                                // run.
                                AddSystemsToCatalogDevice(catDev, enDevice);
                            }
                        }
                    }
                }
                return devicesList;
            }
            catch (Exception ex)
            {
                // A BTException raised by a nested check passes through unchanged. Any other
                // exception, such as a database or mapping error, is wrapped with a message naming
                // this method and passed along with the original.
                if (ex is BTException)
                    throw ex;
                throw new BTException("Unable to GetAllDevices", ex);
            }
        }

        /// <summary>
        /// Add systems associated with the device
        /// </summary>
        /// <param name="catalogueDeviceMc"></param>
        /// <param name="dev"></param>
        private static void AddSystemsToCatalogDevice(CatalogueDeviceMC catalogueDeviceMc, En_Device dev)
        {
            // catDev is null only when a repeated id arrives before any device exists, which
            // happens only if the first row's id equals the -1 start value. That row's system is
            // then dropped.
            if (catalogueDeviceMc == null) 
                return;

            // An id_system of -1 from MDUtils.GetIntValue is treated as no system on this row. Any
            // other value, including 0, adds a SystemMC.
            if (MDUtils.GetIntValue(dev.GetColumn("id_system")) != -1)
            {
                SystemMC sys = new SystemMC();
                sys.IdSystem = MDUtils.GetIntValue(dev.GetColumn("id_system"));
                // Desc reads the row's descr column, the same column the calling methods copy into
                // the device's Line.
                sys.Desc = MDUtils.GetStringValue(dev.GetColumn("descr"));
                sys.XmlKeySystem = MDUtils.GetStringValue(dev.GetColumn("xml_key_system"));
                catalogueDeviceMc.AddSystems(sys);
            }
        }

        /// <summary>
        /// Gets the visible devices
        /// </summary>
        /// <param name="listVT">types of visibility</param>
        /// <returns></returns>
        public List<CatalogueDeviceMC> GetVisibleDevices(List<VisibilityTypeEnum> listVT)
        {
            try
            {
                // An empty list throws this BTException directly. A null list fails on Count
                // instead, and the catch wraps that failure as Unable to GetVisibleDevices.
                if (listVT.Count < 1)
                    throw new BTException(string.Empty, "list of visibility_type must contain at least one element");

                // Each enum member is turned into its name string, and LoadAllVisibilityType
                // filters on those names.
                List<string> vt = new List<string>();
                foreach (VisibilityTypeEnum e in listVT)
                {
                    vt.Add(e.ToString());
                }

                List<CatalogueDeviceMC> devicesList = new List<CatalogueDeviceMC>();
                En_DeviceCollection enDeviceCollection = new En_DeviceCollection();
                // When the load reports nothing, the empty list is returned.
                if (enDeviceCollection.LoadAllVisibilityType(vt))
                {
                    int prevDevice = -1;
                    CatalogueDeviceMC catDev = null;
                    foreach (En_Device enDevice in enDeviceCollection)
                    {
                        // A row without an id aborts the whole call, not just that row.
                        if (!enDevice.Id_Device.HasValue)
                            throw new BTException(string.Empty, "id_device is not valid");

                        // Unlike GetAllDevices, a finished device is added only when the next id
                        // begins, plus once more after the loop. For rows (7,A),(7,B),(9,C),
                        // device 7 is added on reaching 9, and device 9 after the loop.
                        if (prevDevice != enDevice.Id_Device.Value)
                        {
                            // catDev is null only for the first run, so nothing is added on the
                            // very first row.
                            if(catDev != null)
                                devicesList.Add(catDev);

                            //solo per il primo system
                            catDev = new CatalogueDeviceMC();
                            catDev.IDDevice = enDevice.Id_Device.ToString();
                            prevDevice = enDevice.Id_Device.Value;
                            // 0 and 1 map to false and true. Any other value throws a BTException
                            // naming the device, which ends the whole call.
                            switch (enDevice.Visible)
                            {
                                case 0:
                                    {
                                        catDev.Visible = false;
                                        break;
                                    }
                                case 1:
                                    {
                                        catDev.Visible = true;
                                        break;
                                    }
                                default:
                                    throw new BTException(string.Empty, "field Visible for device " + enDevice.Id_Device + " is not valid");
                            }

                            // Null, empty or unknown strings become VisibilityTypeEnum.NULL
                            // instead of throwing.
                            catDev.VisibilityType = GetVisibilityValue(enDevice.Visibility_Type);

                            // Same 0/1 rule as Visible. Visible is checked first, so a row bad in
                            // both reports the Visible error.
                            switch (enDevice.Dependent)
                            {
                                case 0:
                                    {
                                        catDev.Dependent = false;
                                        break;
                                    }
                                case 1:
                                    {
                                        catDev.Dependent = true;
                                        break;
                                    }
                                default:
                                    throw new BTException(string.Empty, "field Dependent for device " + enDevice.Id_Device + " is not valid");
                            }

                            // A null Progressive gives Order 0.
                            if (enDevice.Progressive.HasValue)
                                catDev.Order = enDevice.Progressive.Value;
                            else
                                catDev.Order = 0;

                            catDev.Code = enDevice.Code;
                            catDev.Name = enDevice.Name;
                            catDev.Desc = enDevice.Descr;
                            // Brand and Line are read by column name from the loaded row,
                            // brand_name and descr, not through the brand and line relations that
                            // GetMasterDeviceInfoByCode uses.
                            catDev.Brand = MDUtils.GetStringValue(enDevice.GetColumn("brand_name"));
                            catDev.Line = MDUtils.GetStringValue(enDevice.GetColumn("descr"));

                            //se ha qualche system lo devo aggiungere
                            if (MDUtils.GetIntValue(enDevice.GetColumn("id_system")) != -1)
                            {
                                // Adds the system of the row that opened this device. Systems of
                                // later rows with the same id are added in the else branch.
                                SystemMC sys = new SystemMC();
                                sys.IdSystem = MDUtils.GetIntValue(enDevice.GetColumn("id_system"));
                                sys.Desc = MDUtils.GetStringValue(enDevice.GetColumn("descr"));
                                sys.XmlKeySystem = MDUtils.GetStringValue(enDevice.GetColumn("xml_key_system"));
                                catDev.AddSystems(sys);
                            }
                        }
                        else
                        {
                            //se ha qualche system lo diventa come un system aggiunto in multiple system
                            if (MDUtils.GetIntValue(enDevice.GetColumn("id_system")) != -1)
                            {
                                SystemMC sys = new SystemMC();
                                sys.IdSystem = MDUtils.GetIntValue(enDevice.GetColumn("id_system"));
                                sys.Desc = MDUtils.GetStringValue(enDevice.GetColumn("descr"));
                                sys.XmlKeySystem = MDUtils.GetStringValue(enDevice.GetColumn("xml_key_system"));
                                // catDev is null here only when the first row's id is -1, equal to
                                // the start value. In that case the system is dropped rather than
                                // attached.
                                if (catDev != null)
                                    catDev.AddSystems(sys);
                            }
                        }
                    }
                    // Adds the last run, which never meets a following id inside the loop.
                    if (catDev != null)
                        devicesList.Add(catDev);
                }
                return devicesList;
            }
            catch (Exception ex)
            {
                if (ex is BTException)
                    throw ex;
                throw new BTException("Unable to GetVisibleDevices", ex);
            }
        }

        /// <summary>
        /// Gets all devices
        /// </summary>
        /// <param name="SysName">system name</param>
        /// <returns></returns>
        public List<CatalogueDeviceMC> GetAllDevicesBySystem(string SysName)
        {
            try
            {
                // Returned empty when LoadAllDeviceBySystem reports no rows.
                List<CatalogueDeviceMC> devicesList = new List<CatalogueDeviceMC>();
                En_DeviceCollection enDeviceCollection = new En_DeviceCollection();
                // No grouping: each row yields its own CatalogueDeviceMC with at most one system.
                // A device that comes back on several rows therefore appears several times, each
                // copy with one system.
                if (enDeviceCollection.LoadAllDeviceBySystem(SysName))
                {
                    foreach (En_Device enDevice in enDeviceCollection)
                    {
                        CatalogueDeviceMC catDev = new CatalogueDeviceMC();
                        // A row without an id aborts the call with a BTException.
                        if (!enDevice.Id_Device.HasValue)
                            throw new BTException(string.Empty, "id_device is not valid");
                        catDev.IDDevice = enDevice.Id_Device.ToString();
                        // 0 and 1 map to false and true. Any other value throws and ends the whole
                        // call.
                        switch (enDevice.Visible)
                        {
                            case 0:
                                {
                                    catDev.Visible = false;
                                    break;
                                }
                            case 1:
                                {
                                    catDev.Visible = true;
                                    break;
                                }
                            default:
                                throw new BTException(string.Empty, "field Visible for device " + enDevice.Id_Device + " is not valid");
                        }

                        // Unknown or empty visibility strings become NULL.
                        catDev.VisibilityType = GetVisibilityValue(enDevice.Visibility_Type);

                        switch (enDevice.Dependent)
                        {
                            case 0:
                                {
                                    catDev.Dependent = false;
                                    break;
                                }
                            case 1:
                                {
                                    catDev.Dependent = true;
                                    break;
                                }
                            default:
                                throw new BTException(string.Empty, "field Dependent for device " + enDevice.Id_Device + " is not valid");
                        }

                        // Order falls back to 0 when Progressive is null.
                        if (enDevice.Progressive.HasValue)
                            catDev.Order = enDevice.Progressive.Value;
                        else
                            catDev.Order = 0;

                        catDev.Code = enDevice.Code;
                        catDev.Name = enDevice.Name;
                        catDev.Desc = enDevice.Descr;
                        // Brand and Line come from the joined columns brand_name and descr of the
                        // row.
                        catDev.Brand = MDUtils.GetStringValue(enDevice.GetColumn("brand_name"));
                        catDev.Line = MDUtils.GetStringValue(enDevice.GetColumn("descr"));
                        
                        //se ha qualche system lo devo aggiungere
                        if (MDUtils.GetIntValue(enDevice.GetColumn("id_system")) != -1)
                        {
                            SystemMC sys = new SystemMC();
                            sys.IdSystem = MDUtils.GetIntValue(enDevice.GetColumn("id_system"));
                            sys.Desc = MDUtils.GetStringValue(enDevice.GetColumn("descr"));
                            sys.XmlKeySystem = MDUtils.GetStringValue(enDevice.GetColumn("xml_key_system"));
                            catDev.AddSystems(sys);
                        }

                        // Added unconditionally, in row order, including duplicates of the same
                        // device.
                        devicesList.Add(catDev);
                    }
                }
                return devicesList;
            }
            catch (Exception ex)
            {
                if (ex is BTException)
                    throw ex;
                throw new BTException("Unable to GetAllDevicesBySystem", ex);
            }
        }

        /// <summary>
        /// Gets visible devices by system
        /// </summary>
        /// <param name="SysName"></param>
        /// <param name="listVT"></param>
        /// <returns></returns>
        public List<CatalogueDeviceMC> GetVisibleDevicesBySystem(string SysName, List<VisibilityTypeEnum> listVT)
        {
            try
            {
                // An empty list throws. A null list fails on Count and is wrapped by the catch.
                if (listVT.Count < 1)
                    throw new BTException(string.Empty, "list of visibility_type must contain at least one element");

                // The enum names become strings for the query filter.
                List<string> vt = new List<string>();
                foreach (VisibilityTypeEnum e in listVT)
                {
                    vt.Add(e.ToString());
                }

                List<CatalogueDeviceMC> devicesList = new List<CatalogueDeviceMC>();
                En_DeviceCollection enDeviceCollection = new En_DeviceCollection();
                // The system name and the visibility names both reach LoadVisibleDeviceBySystem.
                // The mapping below is the same one-object-per-row mapping as in
                // GetAllDevicesBySystem, without grouping.
                if (enDeviceCollection.LoadVisibleDeviceBySystem(SysName, vt))
                {
                    foreach (En_Device enDevice in enDeviceCollection)
                    {
                        // A new object per row, so nothing carries over between rows.
                        CatalogueDeviceMC catDev = new CatalogueDeviceMC();

                        if (!enDevice.Id_Device.HasValue)
                            throw new BTException(string.Empty, "id_device is not valid");
                        catDev.IDDevice = enDevice.Id_Device.ToString();
                        switch (enDevice.Visible)
                        {
                            case 0:
                                {
                                    catDev.Visible = false;
                                    break;
                                }
                            case 1:
                                {
                                    catDev.Visible = true;
                                    break;
                                }
                            default:
                                throw new BTException(string.Empty, "field Visible for device " + enDevice.Id_Device + " is not valid");
                        }

                        // Unknown or empty strings become NULL.
                        catDev.VisibilityType = GetVisibilityValue(enDevice.Visibility_Type);

                        switch (enDevice.Dependent)
                        {
                            case 0:
                                {
                                    catDev.Dependent = false;
                                    break;
                                }
                            case 1:
                                {
                                    catDev.Dependent = true;
                                    break;
                                }
                            default:
                                throw new BTException(string.Empty, "field Dependent for device " + enDevice.Id_Device + " is not valid");
                        }

                        // A null Progressive becomes Order 0.
                        if (enDevice.Progressive.HasValue)
                            catDev.Order = enDevice.Progressive.Value;
                        else
                            catDev.Order = 0;

                        catDev.Code = enDevice.Code;
                        catDev.Name = enDevice.Name;
                        catDev.Desc = enDevice.Descr;
                        catDev.Brand = MDUtils.GetStringValue(enDevice.GetColumn("brand_name"));
                        catDev.Line = MDUtils.GetStringValue(enDevice.GetColumn("descr"));

                        //se ha qualche system lo devo aggiungere
                        if (MDUtils.GetIntValue(enDevice.GetColumn("id_system")) != -1)
                        {
                            SystemMC sys = new SystemMC();
                            sys.IdSystem = MDUtils.GetIntValue(enDevice.GetColumn("id_system"));
                            sys.Desc = MDUtils.GetStringValue(enDevice.GetColumn("descr"));
                            sys.XmlKeySystem = MDUtils.GetStringValue(enDevice.GetColumn("xml_key_system"));
                            catDev.AddSystems(sys);
                        }

                        devicesList.Add(catDev);
                    }
                }
                return devicesList;
            }
            catch (Exception ex)
            {
                if (ex is BTException)
                    throw ex;
                throw new BTException("Unable to GetVisibleDevicesBySystem", ex);
            }
        }

        /// <summary>
        /// Get the devices which are dependents of a master
        /// </summary>
        /// <param name="MasterCode">master code</param>
        /// <returns></returns>
        public List<CatalogueDeviceMC> GetDependenciesByCode(int MasterCode)
        {
            try
            {
                List<CatalogueDeviceMC> devicesList = new List<CatalogueDeviceMC>();
                En_DeviceCollection enDeviceCollection = new En_DeviceCollection();
                // Same grouping as GetVisibleDevices. Consecutive rows with one id_device merge
                // into one device, which is added when the id changes and once more after the
                // loop. The rows for the master code must therefore arrive with each device's rows
                // adjacent.
                if (enDeviceCollection.LoadDependenciesByCode(MasterCode))
                {
                    int prevDevice = -1;
                    CatalogueDeviceMC catDev = null;
                    foreach (En_Device enDevice in enDeviceCollection)
                    {
                        // A row without an id aborts the call.
                        if (!enDevice.Id_Device.HasValue)
                            throw new BTException(string.Empty, "id_device is not valid");

                        // A new id closes the previous device and opens a new one. The same id
                        // only contributes its system.
                        if (prevDevice != enDevice.Id_Device.Value)
                        {
                            if (catDev != null)
                                devicesList.Add(catDev);

                            //solo per il primo system
                            catDev = new CatalogueDeviceMC();
                            catDev.IDDevice = enDevice.Id_Device.ToString();
                            prevDevice = enDevice.Id_Device.Value;
                            switch (enDevice.Visible)
                            {
                                case 0:
                                    {
                                        catDev.Visible = false;
                                        break;
                                    }
                                case 1:
                                    {
                                        catDev.Visible = true;
                                        break;
                                    }
                                default:
                                    throw new BTException(string.Empty, "field Visible for device " + enDevice.Id_Device + " is not valid");
                            }

                            // Unknown or empty strings become NULL.
                            catDev.VisibilityType = GetVisibilityValue(enDevice.Visibility_Type);

                            switch (enDevice.Dependent)
                            {
                                case 0:
                                    {
                                        catDev.Dependent = false;
                                        break;
                                    }
                                case 1:
                                    {
                                        catDev.Dependent = true;
                                        break;
                                    }
                                default:
                                    throw new BTException(string.Empty, "field Dependent for device " + enDevice.Id_Device + " is not valid");
                            }

                            if (enDevice.Progressive.HasValue)
                                catDev.Order = enDevice.Progressive.Value;
                            else
                                catDev.Order = 0;

                            catDev.Code = enDevice.Code;
                            catDev.Name = enDevice.Name;
                            catDev.Desc = enDevice.Descr;
                            catDev.Brand = MDUtils.GetStringValue(enDevice.GetColumn("brand_name"));
                            // Line and each system's Desc both read the descr column.
                            catDev.Line = MDUtils.GetStringValue(enDevice.GetColumn("descr"));

                            //se ha qualche system lo devo aggiungere
                            if (MDUtils.GetIntValue(enDevice.GetColumn("id_system")) != -1)
                            {
                                SystemMC sys = new SystemMC();
                                sys.IdSystem = MDUtils.GetIntValue(enDevice.GetColumn("id_system"));
                                sys.Desc = MDUtils.GetStringValue(enDevice.GetColumn("descr"));
                                sys.XmlKeySystem = MDUtils.GetStringValue(enDevice.GetColumn("xml_key_system"));
                                catDev.AddSystems(sys);
                            }
                        }
                        else
                        {
                            //se ha qualche system lo diventa come un system aggiunto in multiple system
                            if (MDUtils.GetIntValue(enDevice.GetColumn("id_system")) != -1)
                            {
                                SystemMC sys = new SystemMC();
                                sys.IdSystem = MDUtils.GetIntValue(enDevice.GetColumn("id_system"));
                                sys.Desc = MDUtils.GetStringValue(enDevice.GetColumn("descr"));
                                sys.XmlKeySystem = MDUtils.GetStringValue(enDevice.GetColumn("xml_key_system"));
                                // Null only when the first row's id is -1, equal to the start
                                // value. That system is then dropped.
                                if (catDev != null)
                                    catDev.AddSystems(sys);
                            }
                        }
                    }
                    // Adds the last device, which no following id closes.
                    if (catDev != null)
                        devicesList.Add(catDev);
                }
                return devicesList;
            }
            catch (Exception ex)
            {
                if (ex is BTException)
                    throw ex;
                throw new BTException("Unable to GetDependenciesByCode", ex);
            }
        }

        /// <summary>
        /// Gets the devce info by code
        /// </summary>
        /// <param name="deviceId"></param>
        /// <returns></returns>
        public CatalogueDeviceMC GetDeviceInfoByCode(int deviceId)
        {
            try
            {
                // No row for the key returns an empty CatalogueDeviceMC rather than null, unlike
                // LoadCatalogueDetailByCode and GetDeviceByIdItem. Callers must not test this
                // result for null to detect a missing device.
                En_Device dev = new En_Device();
                if(dev.LoadByPrimaryKey(deviceId))
                {
                    // The full mapping, including pictures, relations and the row's system.
                    return GetCatalogDeviceFromEnDevice(dev);
                }

              return new CatalogueDeviceMC();
            }
            catch (Exception ex)
            {
                if (ex is BTException)
                    throw ex;
                throw new BTException("Unable to GetDeviceInfoByCode", ex);
            }
        }

        /// <summary>
        /// Load CatalogueBTDevice from device id
        /// </summary>
        /// <param name="code">device id</param>
        /// <returns>A CatalogueBTDevice instance for device with idDevice</returns>
        public CatalogueDeviceMC LoadCatalogueDetailByCode(string code)
        {
            try
            {
                En_Device en_device = new En_Device();

                // Returns null when LoadCatalogueDetailByCode finds nothing for the code.
                if (en_device.LoadCatalogueDetailByCode(code))
                    return GetCatalogDeviceFromEnDevice(en_device);

                return null;
            }
            catch (Exception ex)
            {
                if (ex is BTException)
                    throw ex;
                // The message says CatalogueDetailByCode, while the method is
                // LoadCatalogueDetailByCode.
                throw new BTException("Unable to CatalogueDetailByCode", ex);
            }
        }

        /// <summary>
        /// Get the master device from a dependet code
        /// </summary>
        /// <param name="DependentCode">dependent code</param>
        /// <returns></returns>
        public CatalogueDeviceMC GetMasterDeviceInfoByCode(int DependentCode)
        {
            try
            {
                // Returned empty when no master row loads for the dependent code.
                CatalogueDeviceMC catDev = new CatalogueDeviceMC();
                En_Device dev = new En_Device();
                if (dev.LoadMasterDeviceInfoByCode(DependentCode))
                {
                    // A master row without an id throws before any field is set.
                    if (!dev.Id_Device.HasValue)
                        throw new BTException(string.Empty, "id_device is not valid");
                    catDev.IDDevice = dev.Id_Device.ToString();
                    // The Parse helpers also reject null flags, each with its own can not be null
                    // message.
                    catDev.Visible = ParseVisibility(dev.Visible, dev.Id_Device.Value);
                    catDev.VisibilityType = GetVisibilityValue(dev.Visibility_Type);
                    catDev.Dependent = ParseDependent(dev.Dependent, dev.Id_Device.Value);
                    catDev.Order = dev.Progressive.HasValue ? dev.Progressive.Value : 0;
                    catDev.Code = dev.Code;
                    catDev.Name = dev.Name;
                    catDev.Desc = dev.Descr;
                    // Brand and Line come through the brand and line relations here, not from
                    // joined columns. A missing relation gives an empty string.
                    catDev.Brand = GetBrandName(dev.UpToEn_BrandByIdBrand);
                    catDev.Line = GetLineDesc(dev.UpToEn_LineById_Line);

                    // Systems come from the entity's related system collection, not from an
                    // id_system column. Entries without an id are skipped.
                    foreach (En_System sys in dev.UpToEn_SystemCollection)
                    {
                        if (sys.Id_System.HasValue)
                        {
                            SystemMC t = new SystemMC();
                            t.IdSystem = sys.Id_System.Value;
                            t.Desc = sys.Descr;
                            t.XmlKeySystem = sys.Xml_Key_System;
                            catDev.AddSystems(t);
                        }
                    }
                }
                return catDev;
            }
            catch (Exception ex)
            {
                if (ex is BTException)
                    throw ex;
                throw new BTException("Unable to GetMasterDeviceInfoByCode", ex);
            }
        }
        #endregion
        #endregion

        #region IDeviceQueriesAdapter members
        /// <summary>
        /// Get the Visibility Type enum from its string representation
        /// </summary>
        /// <param name="visibilityTypeStr"></param>
        /// <returns></returns>
        private static VisibilityTypeEnum GetVisibilityValue(string visibilityTypeStr)
        {
            // Null or empty returns NULL before any Enum call.
            if (string.IsNullOrEmpty(visibilityTypeStr))
                return VisibilityTypeEnum.NULL;

            // IsDefined compares a string with member names case-sensitively, so only an exact
            // name reaches Parse. A string differing only in case, or a numeric string such as
            // "2", falls through to NULL.
            if (Enum.IsDefined(typeof(VisibilityTypeEnum), visibilityTypeStr))
                return (VisibilityTypeEnum)Enum.Parse(typeof(VisibilityTypeEnum), visibilityTypeStr, true);

            return VisibilityTypeEnum.NULL;
        }

        /// <summary>
        /// Get Brand name
        /// </summary>
        /// <param name="brandEntity"></param>
        /// <returns></returns>
        private static string GetBrandName(En_Brand brandEntity)
        {
            // A null relation gives an empty string, so callers can assign the result without a
            // check.
            if (brandEntity != null)
                return brandEntity.Brand_Name;
            return string.Empty;
        }

        /// <summary>
        /// Get Line description
        /// </summary>
        /// <param name="lineEntity"></param>
        /// <returns></returns>
        private static string GetLineDesc(En_Line lineEntity)
        {
            // A null relation gives an empty string.
            if (lineEntity != null)
                return lineEntity.Descr;
            return string.Empty;
        }

        /// <summary>
        /// Load CatalogueBTDevice from device id
        /// </summary>
        /// <param name="idDevice">device id</param>
        /// <returns>A CatalogueBTDevice instance for device with idDevice</returns>
        public CatalogueBTDevice RetrieveDeviceCatalogueDetail(int idDevice)
        {
            //this sql query is for the CatalogueBTDevice class //and CatalogueBTConf class with relted classes BTConf and BTConfValue
            try
            {
                // The detail is built in stages. First the device row with its brand, line and
                // item relations, then config modes and configurations keyed by the item id, then
                // systems keyed by the device id, then key objects keyed by the item id.
                CatalogueBTDevice catBtDev = new CatalogueBTDevice();
                En_Device enDev = new En_Device();
                enDev.LoadByPrimaryKey(idDevice);
                catBtDev.Code = enDev.Code;
                catBtDev.Name = enDev.Name;
                catBtDev.Desc = enDev.Descr;
                catBtDev.Brand = enDev.UpToEn_BrandByIdBrand.Brand_Name;
                catBtDev.Line = enDev.UpToEn_LineById_Line.Descr;
                // Null ids become 0. Default_System and Device_Family hold the number as text, so
                // an Id_System of 12 gives "12" and null gives "0".
                catBtDev.ID_Device = enDev.Id_Device ?? 0;
                // Slots come from the related item, and a null count becomes 0.
                catBtDev.Slots = enDev.UpToEn_ItemById_item.Slots ?? 0;
                catBtDev.Default_System = (enDev.Id_System ?? 0).ToString();
                catBtDev.Device_Family = (enDev.Id_Family ?? 0).ToString();

                #region retrieve config mode
                As_Item_Config_ModeQuery qry2 = new As_Item_Config_ModeQuery();
                As_Item_Config_ModeCollection coll2 = new As_Item_Config_ModeCollection();

                // Config modes are selected by the device's item, not by the device itself.
                qry2.Where(qry2.Id_Item == enDev.Id_Item);
                coll2.Load(qry2);

                foreach (As_Item_Config_Mode itm in coll2)
                    catBtDev.AddConfigModes((ConfigModeEnum) (itm.Config_Mode ?? 0));
                #endregion

                #region retrieve system, modObj and function by idDevice
                As_Device_SystemQuery qry3 = new As_Device_SystemQuery();
                As_Device_SystemCollection coll3 = new As_Device_SystemCollection();

                // Device-system links are selected by the device id passed in.
                qry3.Where(qry3.Id_Device == idDevice);
                coll3.Load(qry3);

                foreach (As_Device_System dsItem in coll3)
                {
                    #region retrieve sys and set function
                    En_System sys = new En_System();
                    // A null system id loads key 0. The loaded Descr then becomes
                    // ObjectModel.System.
                    sys.LoadByPrimaryKey(dsItem.Id_System ?? 0);
                    // The system id is stored as text, "0" when null.
                    catBtDev.AddSystems((dsItem.Id_System ?? 0).ToString());
                    #endregion

                    #region modobj
                    ObjectModel modObj = new ObjectModel();
                    // Lifted int? equality is true when both ids are equal, and also when both are
                    // null.
                    modObj.MainSystem = (enDev.Id_System == dsItem.Id_System);
                    // A null Device_Modobj becomes 0.
                    modObj.ModObj = dsItem.Device_Modobj ?? 0;
                    modObj.System = sys.Descr;
                    catBtDev.AddModObjs(modObj);
                    #endregion
                }
                #endregion

                #region retrieve keyObject informations related to device//
                As_Object_ItemQuery qry4 = new As_Object_ItemQuery();
                As_Object_ItemCollection coll4 = new As_Object_ItemCollection();

                // Grouping by Key_Object yields one row per key object of the item, so each key
                // object adds exactly one DefaultKeyObject.
                qry4.Where(qry4.Id_Item == (enDev.Id_Item ?? 0));
                qry4.GroupBy(qry4.Key_Object);
                coll4.Load(qry4);

                foreach (As_Object_Item objIt in coll4)
                {
                    DefaultKeyObject defKO = new DefaultKeyObject();
                    // The key object id travels to text and back to int for the load. A null key
                    // becomes "0" and loads key 0.
                    defKO.ID_Object = (objIt.Key_Object ?? 0).ToString();
                    En_Key_Object enKObj = new En_Key_Object();
                    enKObj.LoadByPrimaryKey(Convert.ToInt32(defKO.ID_Object));
                    defKO.Desc = enKObj.Descr;
                    // Name holds the loaded key object's own Key_Object number as text, "0" when
                    // null.
                    defKO.Name = (enKObj.Key_Object ?? 0).ToString();
                    // The key object's Slots converted to int become SlotsSize.
                    defKO.SlotsSize = Convert.ToInt32(enKObj.Slots);

                    As_Object_ItemQuery objItemQr = new As_Object_ItemQuery();
                    As_Object_Item objItem = new As_Object_Item();

                    // Looks for a row of this item and key object whose first slot is 1. When
                    // such a row loads, the slot is 1.
                    objItemQr.Where(objItemQr.Id_Item == objIt.Id_Item &&
                                     objItemQr.Key_Object == objIt.Key_Object &&
                                     objItemQr.First_Slot == 1);
                    // Any exception while loading the first-slot row sets Slot to 0 and lets the
                    // loop continue, instead of ending the call.
                    try
                    {
                        objItem.Load(objItemQr);
                        defKO.Slot = Convert.ToInt32(objItem.First_Slot);
                    }
                    catch (Exception)
                    {
                        //slot not found
                        defKO.Slot = 0;
                    }

                    // Added in the order the grouped key-object rows are returned.
                    catBtDev.AddDefaultKeyObjects(defKO);
                }
                #endregion

                #region retrieve conf //

                As_Item_ConfQuery qry5 = new As_Item_ConfQuery();
                As_Item_ConfCollection coll5 = new As_Item_ConfCollection();

                // Configurations are also selected by the item id.
                qry5.Where(qry5.Id_Item == enDev.Id_Item);
                coll5.Load(qry5);

                foreach (As_Item_Conf conf in coll5)
                {
                    BTConf c = new BTConf();
                    // A null type casts to 0. Min and max become text, "0" when null, while
                    // Padding and Progressive become 0 when null.
                    c.ConfigType = (ConfigTypeEnum) (conf.Conf_Type ?? 0);
                    c.DataType = conf.Data_Type;
                    c.MinValue = (conf.Min_Value ?? 0).ToString();
                    c.MaxValue = (conf.Max_Value ?? 0).ToString();
                    c.DefaultValue = conf.Default_Value;
                    c.Padding = conf.Padding ?? 0;
                    c.Progressive = conf.Progressive ?? 0;

                    // Each range of this configuration becomes one BTConfValue. Every one of them
                    // takes its Name from the configuration's Item_Conf.
                    En_Conf_RangeQuery q5 = new En_Conf_RangeQuery("cr");
                    En_Conf_RangeCollection c5 = new En_Conf_RangeCollection();

                    q5.Where(q5.Id_Conf == conf.Id_Conf);
                    c5.Load(q5);

                    foreach (En_Conf_Range range in c5)
                    {
                        BTConfValue confVal = new BTConfValue();
                        confVal.Name = conf.Item_Conf;
                        confVal.ConfValue = range.Value;
                        confVal.Desc = range.Descr;
                        // Hidden links are looked up only for a positive Hidden_Link. Each
                        // As_Hidden_Kconf row with that link adds its Id_Conf as text, "0" when
                        // null.
                        if (range.Hidden_Link.HasValue)
                        {
                            if ((range.Hidden_Link ?? 0) > 0 && range.Hidden_Link.HasValue)
                            {
                                As_Hidden_KconfQuery qr4 = new As_Hidden_KconfQuery();
                                As_Hidden_KconfCollection c4 = new As_Hidden_KconfCollection();

                                qr4.Where(qr4.Hidden_Link == range.Hidden_Link);
                                c4.Load(qr4);

                                foreach (As_Hidden_Kconf hk in c4)
                                    confVal.AddHiddenLinks((hk.Id_Conf ?? 0).ToString());
                            }
                        }
                        // A configuration without ranges is still added, with no values.
                        c.AddBTConfValues(confVal);
                    }
                    // Configurations are added in the order the item query returns them.
                    catBtDev.AddBTConfs(c);
                }
                #endregion

                return catBtDev;
            }
            catch (Exception ex)
            {
                if (ex is BTException)
                    throw ex;
                throw new BTException("Unable to RetrieveDeviceCatalogueDetail", ex);
            }
        }

        /// <summary>
        /// Load the picture files of a device
        /// </summary>
        /// <param name="idDevice">device id</param>
        /// <returns>The list of picture files</returns>
        public List<string> RetrieveDeviceCataloguePic(int idDevice)
        {
            try
            {
                List<string> lC = new List<string>();

                // A subquery selects the picture ids linked to the device. The outer query loads
                // the pictures whose id is in that set, all in a single Load.
                As_Device_PictureQuery q1 = new As_Device_PictureQuery("dp");
                q1.Select(q1.Id_Picture);
                q1.Where(q1.Id_Device == idDevice);

                En_PictureQuery q2 = new En_PictureQuery("p");
                q2.Where(q2.Id_Picture.In(q1));

                En_PictureCollection c2 = new En_PictureCollection();
                c2.Load(q2);

                // Only the file names are returned. A device with no linked pictures gives an
                // empty list.
                foreach (En_Picture p in c2)
                    lC.Add(p.Picture_File);

                return lC;
            }
            catch (Exception ex)
            {
                if (ex is BTException)
                    throw ex;
                throw new BTException("Unable to RetrieveDeviceCataloguePic", ex);
            }
        }

        /// <summary>
        /// List all the devices
        /// </summary>
        /// <returns>A List<CatalogueBTDevice> instance</returns>
        public List<CatalogueBTDevice> ListDevicesCatalogue(int? idBus, int? idSystem, int? idFamily, int? idBrand, int? idLine, int? configMode)
        {
            try
            {
                List<CatalogueBTDevice> lC = new List<CatalogueBTDevice>();

                En_DeviceCollection devColl = new En_DeviceCollection();
                // The six nullable filters are passed unchanged to ListVisibleDevicesCatalogue,
                // which decides how a null filter is treated.
                if (devColl.ListVisibleDevicesCatalogue(idBus, idSystem, idFamily, idBrand, idLine, configMode))
                {
                    foreach (En_Device dev in devColl)
                    {
                        CatalogueBTDevice catBtDev = new CatalogueBTDevice();

                        catBtDev.Code = dev.Code;
                        catBtDev.Name = dev.Name;
                        catBtDev.Desc = dev.Descr;
                        // Brand, line and slot values are read through the related brand, line and
                        // item entities.
                        catBtDev.Brand = dev.UpToEn_BrandByIdBrand.Brand_Name;
                        catBtDev.Line = dev.UpToEn_LineById_Line.Descr;
                        // Null ids become 0. The system and family ids become text, "0" when null.
                        catBtDev.ID_Device = dev.Id_Device ?? 0;
                        catBtDev.Slots = dev.UpToEn_ItemById_item.Slots ?? 0;
                        catBtDev.Default_System = (dev.Id_System ?? 0).ToString();
                        catBtDev.Device_Family = (dev.Id_Family ?? 0).ToString();

                        lC.Add(catBtDev);
                    }
                }

                return lC;
            }
            catch (Exception ex)
            {
                if (ex is BTException)
                    throw ex;
                throw new BTException("Unable to ListDevicesCatalogue", ex);
            }
        }

        /// <summary>
        /// Return all the buses of the catalogue
        /// </summary>
        /// <returns></returns>
        public List<CatalogueBTBus> ListBusCatalogue()
        {
            try
            {
                List<CatalogueBTBus> lC = new List<CatalogueBTBus>();

                En_BusCollection busColl = new En_BusCollection();
                // Loads every bus row without a filter.
                busColl.LoadAll();

                foreach(En_Bus bus in busColl)
                {
                  CatalogueBTBus btBus = new CatalogueBTBus();
                  // A null bus id becomes 0.
                  btBus.Id_Bus = bus.Id_Bus ?? 0;
                  // A null bus type becomes 0.
                  btBus.Type = bus.Id_Bus_Type ?? 0;
                  btBus.Desc = bus.Descr;
                  btBus.Level = bus.Level ?? 0;
                  // Level and Level_Id both take bus.Level, so they always hold the same number, 0
                  // when null.
                  btBus.Level_Id = bus.Level ?? 0;
                  lC.Add(btBus);
                }

                return lC;
            }
            catch (Exception ex)
            {
                if (ex is BTException)
                    throw ex;
                throw new BTException("Unable to ListBusCatalogue", ex);
            }
        }


        /// <summary>
        /// Return all the systems of the catalogue
        /// </summary>
        /// <returns></returns>
        public List<CatalogueBTSystem> ListSystemCatalogue()
        {
            try
            {
                List<CatalogueBTSystem> lC = new List<CatalogueBTSystem>();

                En_SystemCollection sysColl = new En_SystemCollection();
                // Loads every system row without a filter.
                sysColl.LoadAll();

                foreach(En_System sys in sysColl)
                {
                    CatalogueBTSystem btSys = new CatalogueBTSystem();
                    btSys.ID_System = sys.Id_System ?? 0;
                    // A null modobj becomes 0.
                    btSys.ModObj = sys.Sys_Modobj ?? 0;
                    btSys.Name = sys.Name;
                    btSys.Desc = sys.Descr;
                    // Type takes the system's Xml_Key_System string.
                    btSys.Type = sys.Xml_Key_System;

                    lC.Add(btSys);
                }
                return lC;
            }
            catch (Exception ex)
            {
                if (ex is BTException)
                    throw ex;
                throw new BTException("Unable to ListSystemCatalogue", ex);
            }
        }

        /// <summary>
        /// Return all the families of the catalogue
        /// </summary>
        /// <returns></returns>
        public List<CatalogueBTFamily> ListFamilyCatalogue()
        {
            try
            {
                List<CatalogueBTFamily> lC = new List<CatalogueBTFamily>();

                En_Object_Device_FamilyCollection familyColl = new En_Object_Device_FamilyCollection();
                // Loads every family row without a filter.
                familyColl.LoadAll();

                foreach(En_Object_Device_Family family in familyColl)
                {
                    CatalogueBTFamily btFam = new CatalogueBTFamily();
                    btFam.ID_Family = family.Id_Family ?? 0;
                    btFam.Name = family.Family_Name;
                    btFam.Descr = family.Descr;
                    // Null id and Progressive become 0.
                    btFam.Progressive = family.Progressive ?? 0;

                    lC.Add(btFam);
                }
                return lC;
            }
            catch (Exception ex)
            {
                if (ex is BTException)
                    throw ex;
                throw new BTException("Unable to ListFamilyCatalogue", ex);
            }
        }

        /// <summary>
        /// Return all the brands of the catalogue
        /// </summary>
        /// <returns></returns>
        public List<CatalogueBTBrand> ListBrandCatalogue()
        {
            try
            {
                List<CatalogueBTBrand> lC = new List<CatalogueBTBrand>();

                En_BrandCollection brandColl = new En_BrandCollection();
                // Loads every brand row without a filter.
                brandColl.LoadAll();

                foreach(En_Brand brand in brandColl)
                {
                    CatalogueBTBrand btBrand = new CatalogueBTBrand();
                    btBrand.ID_Brand = brand.Id_Brand ?? 0;
                    btBrand.Name = brand.Brand_Name;
                    // A null Brand_Modobj becomes 0.
                    btBrand.ModObj = brand.Brand_Modobj ?? 0;
                    lC.Add(btBrand);
                }
                return lC;
            }
            catch (Exception ex)
            {
                if (ex is BTException)
                    throw ex;
                throw new BTException("Unable to ListBrandCatalogue", ex);
            }
        }

        /// <summary>
        /// Return all the lines of the catalogue
        /// </summary>
        /// <returns></returns>
        public List<CatalogueBTLine> ListLineCatalogue()
        {
            try
            {
                List<CatalogueBTLine> lC = new List<CatalogueBTLine>();

                En_LineCollection lineColl = new En_LineCollection();
                // Loads every line row without a filter.
                lineColl.LoadAll();

                foreach(En_Line line in lineColl)
                {
                    CatalogueBTLine btLine = new CatalogueBTLine();

                    btLine.Name = line.Line_Name;
                    btLine.Descr = line.Descr;
                    btLine.ID_Line = line.Id_Line ?? 0;
                    // A null brand id becomes 0, so the line keeps a 0 link to its brand.
                    btLine.ID_Brand = line.Id_Brand ?? 0;
                    btLine.Line_ModObj = line.Line_Modobj ?? 0;
                    lC.Add(btLine);
                }
                return lC;
            }
            catch (Exception ex)
            {
                if (ex is BTException)
                    throw ex;
                throw new BTException("Unable to ListLineCatalogue", ex);
            }
        }

        /// <summary>
        /// Get a device from idItem
        /// </summary>
        /// <param name="idItem">The item id</param>
        /// <returns></returns>
        [Obsolete("call GetDevicesByIdItem. IdItem is not unique in en_device table.")]
        public CatalogueDeviceMC GetDeviceByIdItem(int idItem)
        {
            try
            {
                En_Device dev = new En_Device();
                // Returns null when nothing loads. When several devices share the item, only the
                // one LoadDeviceByIdItem loads is mapped.
                if (dev.LoadDeviceByIdItem(idItem))
                {
                    return GetCatalogDeviceFromEnDevice(dev);
                }

                return null;
            }
            catch (Exception ex)
            {
                if (ex is BTException)
                    throw ex;
                throw new BTException("Unable to GetDeviceByIdItem", ex);
            }
        }

        /// <summary>
        /// Gets the devices with that idItem
        /// </summary>
        /// <param name="idItem"></param>
        /// <returns></returns>
        public List<CatalogueDeviceMC> GetDevicesByIdItem(int idItem)
        {
            try
            {
                List<CatalogueDeviceMC> lC = new List<CatalogueDeviceMC>();

                En_DeviceCollection devColl = new En_DeviceCollection();
                // Each device of the item is mapped in full, including one picture lookup per
                // device. The list is empty when the load reports nothing.
                if (devColl.LoadDevicesByIdItem(idItem))
                {
                    foreach (En_Device dev in devColl)
                    {
                        CatalogueDeviceMC catDev = GetCatalogDeviceFromEnDevice(dev);
                        lC.Add(catDev);
                    }
                }

                return lC;
            }
            catch (Exception ex)
            {
                if (ex is BTException)
                    throw ex;
                throw new BTException("Unable to GetDevicesByIdItem", ex);
            }
        }

        /// <summary>
        /// Generate a catalog Device MC from an en_device
        /// </summary>
        /// <param name="dev">en_device</param>
        /// <returns></returns>
        private static CatalogueDeviceMC GetCatalogDeviceFromEnDevice(En_Device dev)
        {
            CatalogueDeviceMC catDev = new CatalogueDeviceMC();
            // Checked first because the id drives the picture lookup and the flag error messages.
            if (!dev.Id_Device.HasValue)
                throw new BTException(string.Empty, "id_device is not valid");

            // Picture paths come from the entity's own RetrieveDeviceCataloguePic. They are added
            // as icon paths in the order returned.
            List<string> pics = dev.RetrieveDeviceCataloguePic(dev.Id_Device.Value);
            foreach (string pic in pics)
                catDev.AddIconPath(pic);
            catDev.IDDevice = dev.Id_Device.ToString();
            // Visible is parsed before Dependent, so a row bad in both reports the Visible error.
            catDev.Visible = ParseVisibility(dev.Visible, dev.Id_Device.Value);
            catDev.Dependent = ParseDependent(dev.Dependent, dev.Id_Device.Value);
            // Unknown or empty strings become NULL.
            catDev.VisibilityType = GetVisibilityValue(dev.Visibility_Type);
            catDev.Order = dev.Progressive.HasValue ? dev.Progressive.Value : 0;

            catDev.Code = dev.Code;
            catDev.Name = dev.Name;
            catDev.Desc = dev.Descr;
            // Desc and Description both hold Descr.
            catDev.Description = dev.Descr;
            // Function, SubFunction and Aesthetics come from the system, family and line
            // relations, and are empty when a relation is null.
            catDev.Function = dev.UpToEn_SystemById_System != null ? dev.UpToEn_SystemById_System.Descr : string.Empty;
            catDev.SubFunction = dev.UpToEn_Object_Device_FamilyById_family != null ? dev.UpToEn_Object_Device_FamilyById_family.Family_Name : string.Empty;
            catDev.Aesthetics = dev.UpToEn_LineById_Line != null ? dev.UpToEn_LineById_Line.Line_Name : string.Empty;
            // Brand and Line read joined columns by name, as in the list methods. Their values
            // depend on the columns the loading query returned.
            catDev.Brand = MDUtils.GetStringValue(dev.GetColumn("brand_name"));
            catDev.Line = MDUtils.GetStringValue(dev.GetColumn("descr"));
            catDev.IdLine = dev.Id_Line ?? 0;
            catDev.IdBrand = dev.Id_Brand ?? 0;
            // IdItem keeps its default when the device has no item.
            if (dev.Id_Item.HasValue)
                catDev.IdItem = dev.Id_Item.Value;
            // Adds the row's own system. This is how the grouping in GetAllDevices gets the first
            // row's system, with later rows of the same id adding theirs directly.
            AddSystemsToCatalogDevice(catDev, dev);
            return catDev;
        }

         /// <summary>
         /// A null flag throws a can not be null error. 0 and 1 map to false and true. Any other
         /// value, for example 2, throws an is not valid error naming the device id.
         /// </summary>
         private static bool ParseVisibility(int? visibility, int deviceId)
        {
            if (!visibility.HasValue)
                throw new BTException(string.Empty, string.Format("field Visible for device {0} can not be null",deviceId));

            switch (visibility.Value)
            {
                case 0:
                    return false;
                case 1:
                    return true;
                default:
                    throw new BTException(string.Empty, string.Format("field Visible for device {0} is not valid",deviceId));
            }
        }

        /// <summary>
        /// Same rules as ParseVisibility, applied to the Dependent flag with its own messages.
        /// </summary>
        private static bool ParseDependent(int? dependent, int deviceId)
        {
            if (!dependent.HasValue)
                throw new BTException(string.Empty, string.Format("field Dependent for device {0} can not be null",deviceId));

            switch (dependent.Value)
            {
                case 0:
                    return false;
                case 1:
                    return true;
                default:
                    throw new BTException(string.Empty, string.Format("field Dependent for device {0} is not valid",deviceId));
            }
        }
        #endregion
    }
}
