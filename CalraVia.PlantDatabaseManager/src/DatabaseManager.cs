/*
 * Wraps two back ends behind one lazily created singleton. The first is a DataMangerCtrl catalogue
 * controller, reached through synchronous lookups that map its records to Device, Item and
 * Parameters objects. The second is up to two ConnectorInterface instances for the
 * virtual-configuration project, reached through the VC-prefixed calls. Which back ends exist is
 * fixed by the Databases flags given to the GetInstance call that creates the instance, and
 * ReleaseInstance tears them down so the next call can build a new set. Nearly every wrapper logs,
 * stamps the shared _startTime, calls the back end, turns an exception or a non-NoError result
 * code into errorMessage, and may log elapsed time through ShowPerf. Asynchronous MHZ import and
 * export start on the primary connector and report back through its AsyncResult event, which is
 * repackaged as ConnectorInterfaceAsyncResultReturned.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using CyneVex;
using static CyneVex.Error_History;
using CalraVia.Core.Asynch;
using CalraVia.Data.DMController;
using CalraVia.GUIMasterCommon;
using CalraVia.Magrathea.DataManager;
 
namespace CalraVia.PlantDatabaseManager
{
    /// <summary>
    /// Signature for forwarded async results. asyncAction is the
    /// ConnectorInterface.enAsyncResultAction value cast to int, and message is the first value of
    /// the connector's result dictionary. resultOk and resultWarning are substring tests on that
    /// message, and parameters holds every later dictionary value in enumeration order.
    /// </summary>
    public delegate void ConnectorInterfaceAsyncResultReturnedHandler(int asyncAction, bool resultOk, bool resultWarning, string message, List<object> parameters);

    /// <summary>
    /// Singleton facade, constructed only through GetInstance. The creating call decides once which
    /// back ends the instance owns. Methods that use _dataMangerCtrl, ConnectorInterface or
    /// ConnectorInterface2 assume the matching Databases flag was set at that moment.
    /// </summary>
    public class DatabaseManager
    {
        #region DELEGATES
        /// <summary>
        /// Raised from ConnectorInterface_AsyncResult, and only for results of the primary
        /// ConnectorInterface, because the secondary connector is never subscribed. When nobody has
        /// subscribed, the incoming dictionary is not even read.
        /// </summary>
        public event ConnectorInterfaceAsyncResultReturnedHandler ConnectorInterfaceAsyncResultReturned;

        /// <summary>
        /// Public delegate fields rather than events, so any caller may assign, replace or invoke
        /// them directly. This one is invoked at the start of each VCUpdateDevice* wrapper, with
        /// this manager as sender.
        /// </summary>
        public EventHandler VCUpdateDeviceStarted;
        /// <summary>
        /// Invoked in the finally block of each VCUpdateDevice* wrapper, so it fires after success,
        /// after a failed result code and after an exception alike. The sender argument is the
        /// forceReseletion bool boxed as object, not the manager, so handlers cast the sender to
        /// bool to read that flag.
        /// </summary>
        public EventHandler VCUpdateDeviceEnded;
 
        #endregion DELEGATES
        #region FIELDS AND CONSTANTS
        /// <summary>
        ///     single instance of the class - singleton
        /// </summary>
        private static DatabaseManager _instance;
        
        /// <summary>
        /// databaseManager class has acess to this instance which was created in main module
        /// </summary>
        private DataMangerCtrl _dataMangerCtrl;

        /// <summary>
        /// Bit flags tested one by one with a mask in the constructor, so values can be combined.
        /// Example: LIBRARY_DATABASE is 0x01 | 0x02 | 0x04 = 0x07 and enables all three back ends.
        /// CONFIGURATOR_DATABASE and VCSecondary both equal 0x04 and create only
        /// ConnectorInterface2.
        /// </summary>
        [Flags]
        public enum Databases
        {
            /// <summary>
            /// Requests the catalogue controller. Without this flag, _dataMangerCtrl stays null and
            /// every instance-based catalogue lookup fails into its catch block, returning null or
            /// false with the exception message.
            /// </summary>
            DataManager = 0x01,
            /// <summary>
            /// Requests the primary ConnectorInterface. Most VC methods use it, as do the
            /// VCBTInstallation and VCBTFlatPlant properties, and it is the only connector whose
            /// async results are forwarded.
            /// </summary>
            VirtualConfiguration = 0x02,
            /// <summary>
            /// Requests ConnectorInterface2. It is reachable only through VCBTFlatPlant2 and
            /// through the methods that take a Databases argument and are passed a value other than
            /// exactly VirtualConfiguration.
            /// </summary>
            VirtualConfigurationSecondary = 0x04,
            // names of the callers
            LIBRARY_DATABASE = DataManager | VirtualConfiguration | VirtualConfigurationSecondary,
            /// <summary>
            /// CONFIGURATOR_DATABASE and VCSecondary are aliases sharing the value 0x04, so
            /// converting such a value to text, as VCInit's log line does, may print any of the
            /// names carrying that value.
            /// </summary>
            CONFIGURATOR_DATABASE = VirtualConfigurationSecondary,
            VCSecondary = VirtualConfigurationSecondary
        };

        /// <summary>
        /// When true, each wrapper that reaches its success log appends the elapsed milliseconds
        /// from ShowPerf. It never changes a result, and it defaults to false.
        /// </summary>
        public bool PerfCheck { get; set; }

        //holds connector interface creation

        public ConnectorInterface ConnectorInterface
        {
            // Assigned only by the constructor when the VirtualConfiguration flag is present.
            // ReleaseInstance sets it back to null after unsubscribing and calling Cleanup.
            get; private set;
        }

        /// <summary>
        /// Secondary connector, created for the VirtualConfigurationSecondary flag. It has no
        /// AsyncResult subscription, so any async result it raises never reaches
        /// ConnectorInterfaceAsyncResultReturned.
        /// </summary>
        public ConnectorInterface ConnectorInterface2
        {
            get; private set;
        }

        /// <summary>
        /// Time started
        /// </summary>
        private DateTime _startTime;

        /// <summary>
        /// Time Ended
        /// </summary>
        private DateTime _stopTime;

        #endregion

        #region Initialization and Singleton
 
        /// <summary>
        /// Start Database Manager, creating the requested database accesses
        /// </summary>
        /// <param name="database"></param>
        private DatabaseManager(Databases database)
        {
            // Each flag is tested on its own, so a combined value such as 0x03 creates both the
            // catalogue controller and the primary connector. The controller comes from
            // DataMangerCtrl.GetInstance(), which ReleaseInstance pairs with
            // DataMangerCtrl.ReleaseInstance().
            if ((database & Databases.DataManager) == Databases.DataManager)
            {
                _dataMangerCtrl = DataMangerCtrl.GetInstance();
            }

            // The primary connector is subscribed right after creation, so any async operation
            // started later through this manager is forwarded by ConnectorInterface_AsyncResult.
            if ((database & Databases.VirtualConfiguration) == Databases.VirtualConfiguration && ConnectorInterface == null)
            {
                ConnectorInterface = new ConnectorInterface();
                AssignConnectorInterfaceEventHanlders();
            }

            // Crea il riferimento al secondo connector interface solo se non esiste
            if ((database & Databases.VirtualConfigurationSecondary) == Databases.VirtualConfigurationSecondary && ConnectorInterface2 == null)
            {
                // Created without event handlers, so on release it only needs Cleanup, with
                // nothing to detach.
                ConnectorInterface2 = new ConnectorInterface();
            }
        }

        /// <summary>
        /// Pairs with UnassignConnectorInterfaceEventHanlders. Both dereference ConnectorInterface,
        /// so they may only run while the primary connector exists.
        /// </summary>
        private void AssignConnectorInterfaceEventHanlders()
        {
            //Subscribe for result arriving notification
            ConnectorInterface.AsyncResult += ConnectorInterface_AsyncResult;
        }

        /// <summary>
        /// Called by ReleaseInstance before Cleanup. Once detached, the connector's event no longer
        /// holds a reference to this manager, and nothing raised during Cleanup is forwarded.
        /// </summary>
        private void UnassignConnectorInterfaceEventHanlders()
        {
            //Unsubscribe from result arriving notification
            ConnectorInterface.AsyncResult -= ConnectorInterface_AsyncResult;
        }

        /// <summary>
        /// Creates the instance with only the catalogue controller when none exists yet. Otherwise
        /// it returns the existing instance, whatever flags that instance was built with.
        /// </summary>
        public static DatabaseManager GetInstance()
        {
            return (_instance ?? (_instance = new DatabaseManager(Databases.DataManager)));
        }

        /// <summary>
        /// The flags are honoured only by the call that actually creates the instance. Example:
        /// GetInstance() followed by GetInstance(Databases.LIBRARY_DATABASE) returns the first
        /// instance, which still has no ConnectorInterface. To build with other flags, call
        /// ReleaseInstance first.
        /// </summary>
        public static DatabaseManager GetInstance(Databases database)
        {
            return (_instance ?? (_instance = new DatabaseManager(database)));
        }

        /// <summary>
        /// Tears down the singleton so the next GetInstance builds a fresh one, possibly with
        /// different flags. DataMangerCtrl.ReleaseInstance() is called even when no manager
        /// instance exists.
        /// </summary>
        public static void ReleaseInstance()
        {
            DataMangerCtrl.ReleaseInstance();

            //If _instance exist
            if (_instance != null)
            {
                // The order is unsubscribe, then Cleanup, then null the property, so no
                // AsyncResult raised during or after Cleanup is forwarded to subscribers of this
                // manager.
                if (_instance.ConnectorInterface != null)
                {
                    _instance.UnassignConnectorInterfaceEventHanlders();
                    _instance.ConnectorInterface.Cleanup();
                    _instance.ConnectorInterface = null;
                }

                // The secondary connector is cleaned up and cleared the same way, minus the
                // handler detach it never needed.
                if (_instance.ConnectorInterface2 != null)
                {
                    _instance.ConnectorInterface2.Cleanup();
                    _instance.ConnectorInterface2 = null;
                }

                // The back-end fields of the old object are cleared as well, so any caller still
                // holding a reference to the released manager finds its back ends null rather than
                // released objects.
                _instance._dataMangerCtrl = null;
                _instance = null;
            }
        }
        #endregion Initialization and Singleton

        #region DB and VC Init

        /// <summary>
        /// Kept for callers that pass the error text by ref. It forwards to SetConnection, handing
        /// the ref variable over as the out argument, so errorMessage is always overwritten.
        /// </summary>
        [Obsolete("Use SetConnection")]
        public bool Connect(string connectionName, string connectionStr, string provider, string providerClass, DataMangerCtrl.SqlType sqlType, string providerMetaDataKey, string databaseVersion, ref string errorMessage)
        {
            return SetConnection(connectionName, connectionStr, provider, providerClass, sqlType, providerMetaDataKey, databaseVersion, out errorMessage);
        }

        /// <summary>
        ///     Setup connection to the bo database
        /// </summary>
        /// <returns>True if the connection has been set  </returns>
        public bool SetConnection(string connectionName, string connectionStr, string provider, string providerClass, DataMangerCtrl.SqlType sqlType,  string providerMetaDataKey, string databaseVersion, out string errorMessage)
        {
            // Delegates to _dataMangerCtrl.SetConnection and keeps no connection state itself. Any
            // exception, including a null _dataMangerCtrl when the DataManager flag was not set,
            // becomes errorMessage and a false return.
            try
            {
                LogManager.Log("[DatabaseManager][Connect]");
                errorMessage = string.Empty;

                // All seven values pass through unchanged; validation of the connection string,
                // provider and version is left entirely to the controller.
                _dataMangerCtrl.SetConnection(connectionName, connectionStr, provider, providerClass, sqlType, providerMetaDataKey, databaseVersion);

                LogManager.Log("[DatabaseManager][Connect] OK");
                return true;
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                LogManager.Log("[DatabaseManager][Connect] KO! " + errorMessage);
                return false;
            }
        }

        /// <summary>
        ///     Setup connection to the bo database
        /// </summary>
        /// <returns>True if the connection has been set  </returns>
        public bool Connect(string connectionName, string connectionStr, string provider, string providerClass, string  providerMetaDataKey, string databaseVersion, ref string errorMessage)
        {
            // Overload without a SqlType. It chains through the obsolete Connect with
            // DataMangerCtrl.SqlType.All and from there into SetConnection, so all three entry
            // points end in the same call.
            return Connect(connectionName, connectionStr, provider, providerClass, DataMangerCtrl.SqlType.All, providerMetaDataKey, databaseVersion, ref errorMessage);
        }
 
        /// <summary>
        ///     Retrieve all Device
        /// </summary>
        /// <returns>The list  </returns>
        public ObservableCollection<Device> GetEveryDevice(out string errorMessage)
        {
            // Builds one Device per controller record by pairing the record with its catalogue
            // detail, which costs one RetrieveDeviceCatalogueDetail call per device. Example: 200
            // devices means 1 list query plus 200 detail queries before the perf figure is taken.
            try
            {
                LogManager.Log("[DatabaseManager][GetEveryDevice]");
                // _startTime is shared by every wrapper, so ShowPerf measures from the most recent
                // assignment made by any of them.
                _startTime = DateTime.Now;
                errorMessage = string.Empty;

                // An empty controller result skips the loop and returns an empty collection, not
                // null.
                var dataManagerDevices = _dataMangerCtrl.GetAllDevices();

                var devices = new ObservableCollection<Device>();

                foreach (var d in dataManagerDevices)
                {
                    // IDDevice is a string parsed with Int32.Parse. A null, non-numeric or
                    // out-of-range value throws, which abandons the whole collection and returns
                    // null through the catch.
                    CatalogueBTDevice result = _dataMangerCtrl.RetrieveDeviceCatalogueDetail(Int32.Parse(d.IDDevice));
                    devices.Add(new Device(d, result));
                }

                var perf = string.Empty;

                if (PerfCheck)
                {
                    perf = ShowPerf();
                }

                LogManager.Log("[DatabaseManager][GetEveryDevice] OK " + perf);

                // Returns an ObservableCollection, whereas the other multi-device lookups return a
                // List.
                return devices;
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                LogManager.Log("[DatabaseManager][GetEveryDevice] KO! " + errorMessage);
                // On failure the method returns null with errorMessage holding the exception
                // message. On success errorMessage is the empty string, which is how callers tell
                // the two outcomes apart.
                return null;
            }
        }


        /// <summary>
        ///     Retrieve all Device dependencies for the supplied Master ID
        /// </summary>
        /// <returns>The list  </returns>
        public List<Device> GetDependenciesByCode(int masterId, out string errorMessage)
        {
            // Same mapping as GetEveryDevice, but over the records the controller returns for
            // masterId. An empty result yields an empty list; a parse or query failure yields
            // null.
            try
            {
                LogManager.Log("[DatabaseManager][GetDependenciesByCode] masterId: " + masterId);
                _startTime = DateTime.Now;
                errorMessage = string.Empty;

                var dataManagerDevices = _dataMangerCtrl.GetDependenciesByCode(masterId);

                var devices = new List<Device>();

                foreach (var d in dataManagerDevices)
                {
                    CatalogueBTDevice result = _dataMangerCtrl.RetrieveDeviceCatalogueDetail(Int32.Parse(d.IDDevice));
                    devices.Add(new Device(d, result));
                }

                var perf = string.Empty;

                if (PerfCheck)
                {
                    perf = ShowPerf();
                }

                LogManager.Log("[DatabaseManager][GetDependenciesByCode] OK " + perf);

                return devices;
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                LogManager.Log("[DatabaseManager][GetDependenciesByCode] KO! " + errorMessage);
                return null;
            }
        }


        /// <summary>
        ///     Retrieve Device Information, by trying to map found values on a flat summary Device class
        /// </summary>
        /// <returns>The Device  </returns>
        public Device GetDeviceInfoByDeviceId(int deviceId, out string errorMessage)
        {
            // Single-device lookup: one controller query by ID, then a catalogue detail query
            // keyed by the IDDevice of the returned record. If the controller returns null,
            // reading IDDevice throws and the method returns null with the exception message.
            try
            {
                LogManager.Log("[DatabaseManager][GetDeviceInfoByCode] deviceId: " + deviceId);
                _startTime = DateTime.Now;
                errorMessage = string.Empty;

                CatalogueDeviceMC dataManagerDevice = _dataMangerCtrl.GetDeviceInfoByCode(deviceId);
                // The catalogue detail is keyed by the parsed IDDevice of the returned record, not
                // by the deviceId argument.
                CatalogueBTDevice result = _dataMangerCtrl.RetrieveDeviceCatalogueDetail(Int32.Parse(dataManagerDevice.IDDevice));

                Device device = new Device(dataManagerDevice, result);

                var perf = string.Empty;

                if (PerfCheck)
                {
                    perf = ShowPerf();
                }

                LogManager.Log("[DatabaseManager][GetDeviceInfoByCode] OK " + perf);

                return device;
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                LogManager.Log("[DatabaseManager][GetDeviceInfoByCode] KO! " + errorMessage);
                return null;
            }
        }

        /// <summary>
        ///     Retrieve Sw_Init Information
        /// </summary>
        /// <returns>The Sw_Init values  </returns>
        public Dictionary<string, string> GetSwInit(out string errorMessage)
        {
            // Returns the controller's SW init key/value map unchanged. _startTime is set, but no
            // perf figure is logged by this method.
            try
            {
                LogManager.Log("[DatabaseManager][GetSwInit]");
                _startTime = DateTime.Now;
                errorMessage = string.Empty;

                var swInit = _dataMangerCtrl.GetSWInit();

                LogManager.Log("[DatabaseManager][GetSwInit] OK ");

                return swInit;
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                LogManager.Log("[DatabaseManager][GetSwInit] KO! " + errorMessage);
                return null;
            }
        }

        /// <summary>
        ///     Retrieve information on the database
        /// </summary>
        /// <returns>The database information  </returns>
        public Dictionary<string, int> GetDbInfo(out string errorMessage)
        {
            // Returns the controller's database information map unchanged. Like GetSwInit, it logs
            // no perf figure.
            try
            {
                LogManager.Log("[DatabaseManager][GetDbInfo]");
                _startTime = DateTime.Now;
                errorMessage = string.Empty;

                var dbInfo = _dataMangerCtrl.GetDbInfo();

                LogManager.Log("[DatabaseManager][GetDbInfo] OK ");

                return dbInfo;
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                LogManager.Log("[DatabaseManager][GetDbInfo] KO! " + errorMessage);
                return null;
            }
        }

        /// <summary>
        ///     Retrieve Device Information, by trying to map found values on a flat summary Device class
        /// </summary>
        /// <returns>The Device  </returns>
        [Obsolete("Use GetDeviceInfoByDeviceId(int, out string)")]
        public Device GetDeviceInfoByCode(int deviceId, out string errorMessage)
        {
            // Obsolete alias that forwards unchanged to GetDeviceInfoByDeviceId. Passing a string
            // argument instead selects the code-based overload further down.
            return GetDeviceInfoByDeviceId(deviceId, out errorMessage);
        }

        /// <summary>
        /// Returns a single device for idItem. The Obsolete message states that IdItem is not
        /// unique; GetDevicesByIdItem returns every match.
        /// </summary>
        [Obsolete("call GetDevicesByIdItem. IdItem is not unique in en_device table.")]
        public Device GetDeviceByIdItem(int idItem, out string errorMessage)
        {
            try
            {
                LogManager.Log("[DatabaseManager][GetDeviceInfoByCode] deviceId: " + idItem);
                _startTime = DateTime.Now;
                errorMessage = string.Empty;

                CatalogueDeviceMC dataManagerDevice = _dataMangerCtrl.GetDeviceByIdItem(idItem);
                CatalogueBTDevice result = _dataMangerCtrl.RetrieveDeviceCatalogueDetail(Int32.Parse(dataManagerDevice.IDDevice));

                Device device = new Device(dataManagerDevice, result);

                var perf = string.Empty;

                if (PerfCheck)
                {
                    perf = ShowPerf();
                }

                LogManager.Log("[DatabaseManager][GetDeviceInfoByCode] OK " + perf);

                return device;
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                LogManager.Log("[DatabaseManager][GetDeviceInfoByCode] KO! " + errorMessage);
                return null;
            }
        }

        /// <summary>
        /// Maps every controller record for idItem to a Device, each with its own catalogue detail
        /// query, and returns the List typed as IEnumerable.
        /// </summary>
        public IEnumerable<Device> GetDevicesByIdItem(int idItem, out string errorMessage)
        {
            try
            {
                LogManager.Log("[DatabaseManager][GetDevicesByIdItem] deviceId: " + idItem);
                _startTime = DateTime.Now;
                errorMessage = string.Empty;

                List<CatalogueDeviceMC> dataManagerDevices = _dataMangerCtrl.GetDevicesByIdItem(idItem);

                List<Device> devices = new List<Device>();

                foreach (var d in dataManagerDevices)
                {
                    CatalogueBTDevice result = _dataMangerCtrl.RetrieveDeviceCatalogueDetail(Int32.Parse(d.IDDevice));
                    devices.Add(new Device(d, result));
                }

                var perf = string.Empty;

                if (PerfCheck)
                {
                    perf = ShowPerf();
                }

                LogManager.Log("[DatabaseManager][GetDevicesByIdItem] OK " + perf);

                return devices;
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                LogManager.Log("[DatabaseManager][GetDevicesByIdItem] KO! " + errorMessage);
                return null;
            }
        }

    /// <summary>
        ///     Retrieve Device Information, by trying to map found values on a flat summary Device class
        /// </summary>
        /// <returns>The Device  </returns>
        public Device GetDeviceInfoByCode(string code, out string errorMessage)
        {
            // Code-based lookup: the controller resolves the string code to a record, and that
            // record's numeric IDDevice then keys the catalogue detail query.
            try
            {
                LogManager.Log("[DatabaseManager][GetDeviceInfoByCode] code: " + code);
                _startTime = DateTime.Now;
                errorMessage = string.Empty;

                CatalogueDeviceMC dataManagerDevice = _dataMangerCtrl.GetDeviceInfoByCode(code);
                CatalogueBTDevice result = _dataMangerCtrl.RetrieveDeviceCatalogueDetail(Int32.Parse(dataManagerDevice.IDDevice));

                Device device = new Device(dataManagerDevice, result);

                var perf = string.Empty;

                if (PerfCheck)
                {
                    perf = ShowPerf();
                }

                LogManager.Log("[DatabaseManager][GetDeviceInfoByCode] OK " + perf);

                return device;
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                LogManager.Log("[DatabaseManager][GetDeviceInfoByCode] KO! " + errorMessage);
                return null;
            }
        }


        /// <summary>
        ///     Retrieve Device Information, by trying to map found values on a flat summary Device class
        /// </summary>
        /// <returns>The Device  </returns>
        public Device GetFatherByCode(int childId, out string errorMessage)
        {
            // Resolves the master record of childId through GetMasterDeviceInfoByCode and maps it
            // like any other device. A null record makes the IDDevice access throw, which leads to
            // a null return.
            try
            {
                LogManager.Log("[DatabaseManager][GetFatherByCode] childId: " + childId);
                _startTime = DateTime.Now;
                errorMessage = string.Empty;

                CatalogueDeviceMC dataManagerDevice = _dataMangerCtrl.GetMasterDeviceInfoByCode(childId);
                CatalogueBTDevice result = _dataMangerCtrl.RetrieveDeviceCatalogueDetail(Int32.Parse(dataManagerDevice.IDDevice));

                Device device = new Device(dataManagerDevice, result);

                var perf = string.Empty;

                if (PerfCheck)
                {
                    perf = ShowPerf();
                }

                LogManager.Log("[DatabaseManager][GetFatherByCode] OK " + perf);

                return device;
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                LogManager.Log("[DatabaseManager][GetFatherByCode] KO! " + errorMessage);
                return null;
            }
        }

        /// <summary>
        ///     Retrieve Item Information by trying to map found values on a flat summary Item class
        /// </summary>
        /// <returns>The Item  </returns>
        public Item GetItem(int deviceId, out string errorMessage)
        {
            // Wraps the controller's ItemMC for deviceId in the flat Item class. No catalogue
            // detail query is involved.
            try
            {
                LogManager.Log("[DatabaseManager][GetItem] deviceId: " + deviceId);
                _startTime = DateTime.Now;
                errorMessage = string.Empty;

                // The argument is a device ID, passed to GetDeviceItem, and not an item ID.
                ItemMC dataManagerItem = _dataMangerCtrl.GetDeviceItem(deviceId);

                Item item = new Item(dataManagerItem);

                var perf = string.Empty;

                if (PerfCheck)
                {
                    perf = ShowPerf();
                }

                LogManager.Log("[DatabaseManager][GetItem] OK " + perf);

                return item;
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                LogManager.Log("[DatabaseManager][GetItem] KO! " + errorMessage);
                return null;
            }
        }

        /// <summary>
        ///     Retrieve the Item parameters by mapping found values on flat summary Parameters classes
        /// </summary>
        /// <returns>The parameters  </returns>
        public List<Parameters> GetItemParameters(int itemId, out string errorMessage)
        {
            // Converts each controller parameter record into a Parameters object, keeping the
            // controller's order. An empty controller list gives an empty result.
            try
            {
                LogManager.Log("[DatabaseManager][GetItemParameters] itemId: " + itemId);
                _startTime = DateTime.Now;
                errorMessage = string.Empty;

                var dataManagerParameters = _dataMangerCtrl.GetItemParameters(itemId);

                var parameters = new List<Parameters>();

                foreach (var item in dataManagerParameters)
                {
                    // Mapping is one-to-one, so the result always has exactly as many entries as
                    // the controller returned.
                    parameters.Add(new Parameters(item));
                }

                var perf = string.Empty;

                if (PerfCheck)
                {
                    perf = ShowPerf();
                }

                LogManager.Log("[DatabaseManager][GetItemParameters] OK " + perf);

                return parameters;
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                LogManager.Log("[DatabaseManager][GetItemParameters] KO! " + errorMessage);
                return null;
            }
        }

        /// <summary>
        /// Returns the controller's firmware list directly, without mapping to a local type.
        /// </summary>
        public List<CatalogueBTFirmware> GetFirmwareByIdItem(int itemId, out string errorMessage)
        {
            try
            {
                LogManager.Log("[DatabaseManager][GetFirmwareByIdItem] itemId: " + itemId);
                _startTime = DateTime.Now;
                errorMessage = string.Empty;

                var dataManagerFirmwares = _dataMangerCtrl.GetFirmwareByIdItem(itemId);

                var perf = string.Empty;

                if (PerfCheck)
                {
                    perf = ShowPerf();
                }

                LogManager.Log("[DatabaseManager][GetFirmwareByIdItem] OK " + perf);

                return dataManagerFirmwares;
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                LogManager.Log("[DatabaseManager][GetFirmwareByIdItem] KO! " + errorMessage);
                return null;
            }
        }

        /// <summary>
        /// Returns the controller's brand object as it comes back. An unknown idBrand yields
        /// whatever the controller returns for it.
        /// </summary>
        public CatalogueBTBrand GetBrandById(int idBrand, out string errorMessage)
        {
            try
            {
                LogManager.Log($"[DatabaseManager][GetBrandById] idBrand: {idBrand}");
                _startTime = DateTime.Now;
                errorMessage = string.Empty;

                var brand = _dataMangerCtrl.GetBrandById(idBrand);

                var perf = string.Empty;

                if (PerfCheck)
                {
                    perf = ShowPerf();
                }

                LogManager.Log("[DatabaseManager][GetBrandById] OK " + perf);

                return brand;
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                LogManager.Log("[DatabaseManager][GetBrandById] KO! " + errorMessage);
                return null;
            }
        }

        /// <summary>
        /// Lists the brand catalogue exactly as returned by ListBrandCatalogue.
        /// </summary>
        public List<CatalogueBTBrand> GetBrandList(out string errorMessage)
        {
            try
            {
                LogManager.Log("[DatabaseManager][GetBrandList]");
                _startTime = DateTime.Now;
                errorMessage = string.Empty;

                var brands = _dataMangerCtrl.ListBrandCatalogue();

                var perf = string.Empty;

                if (PerfCheck)
                {
                    perf = ShowPerf();
                }

                LogManager.Log("[DatabaseManager][GetBrandList] OK " + perf);

                return brands;
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                LogManager.Log("[DatabaseManager][GetBrandList] KO! " + errorMessage);
                return null;
            }
        }

        /// <summary>
        /// This block of language and package lookups calls static DataMangerCtrl methods directly.
        /// It does not need the _dataMangerCtrl instance, and it neither logs, times nor catches
        /// anything, so exceptions reach the caller.
        /// </summary>
        public List<CatalogueBTLanguage> GetLanguagesForDevice(int idItem, int fwV, int fwR)
        {
            return DataMangerCtrl.LoadLanguagePropertiesByIdItemAndFirmware(idItem, fwV, fwR);
        }

        public List<CatalogueBTLanguage> GetLanguagesByPackage(int idPackage)
        {
            return DataMangerCtrl.LoadLanguageByIdPackage(idPackage);
        }

        public CatalogueBTLanguage GetLanguageByCode(string langCode)
        {
            return DataMangerCtrl.GetLanguageByCode(langCode);
        }

        public CatalogueBTPackage LoadPackage(int idPackage)
        {
            return DataMangerCtrl.LoadPackage(idPackage);
        }

        /// <summary>
        /// Second LoadPackage overload: lookup by item ID plus firmware version and revision
        /// returns a list, while the single-ID overload above returns one package.
        /// </summary>
        public List<CatalogueBTPackage> LoadPackage(int idItem, int v, int r)
        {
            return DataMangerCtrl.LoadPackage(idItem, v, r);
        }

        public List<CatalogueBTPackage> GetPackagesByLanguage(int idItem, int v, int r, string languageCode)
        {
            return DataMangerCtrl.GetPackagesByLanguage(idItem, v, r, languageCode);
        }

        /// <summary>
        /// Picks one package for an item, firmware version, revision and gl value. A null or empty
        /// list returns null before any sorting; otherwise the first element after sorting is
        /// returned.
        /// </summary>
        public CatalogueBTPackage GetLatestPackage(int idItem, int v, int r, int gl)
        {
            var packageList = DataMangerCtrl.GetPackagesByGl(idItem, v, r, gl);

            if (packageList == null || packageList.Count == 0)
            {
                return null;
            }

            // Sorts the list returned by GetPackagesByGl in place, so which package comes first is
            // decided entirely by the order CatalogueBTPackageVersionComparer defines.
            packageList.Sort(new CatalogueBTPackageVersionComparer());
            return packageList.FirstOrDefault();
        }

        public CatalogueBTUnicodeSet GetUnicodeSetByPackageId(int idPackage)
        {
            return DataMangerCtrl.GetUnicodeSetByPackageId(idPackage);
        }

        public List<CatalogueBTFile> GetFilesByIdPackage(int idPackage)
        {
            return DataMangerCtrl.GetFilesByIdPackage(idPackage);
        }



        /// <summary>
        ///     Retrieve the parameters for the supplied item, firmware, brand and line
        /// </summary>
        /// <returns>The parameters  </returns>
        public CyneVex.Parameters GetParametersByDevice(int idItem, int fwV, int fwR, int brand, int line, out string errorMessage)
        {
            // Returns the controller's parameter set for the combination of item, firmware
            // version, firmware revision, brand and line, without mapping. Only idItem appears in
            // the log line.
            try
            {
                LogManager.Log("[DatabaseManager][GetParametersByDevice] itemId: " + idItem);
                _startTime = DateTime.Now;
                errorMessage = string.Empty;

                var parameters = _dataMangerCtrl.GetParametersByDevice(idItem, fwV, fwR, brand, line);

                var perf = string.Empty;

                if (PerfCheck)
                {
                    perf = ShowPerf();
                }

                LogManager.Log("[DatabaseManager][GetParametersByDevice] OK " + perf);

                return parameters;
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                LogManager.Log("[DatabaseManager][GetParametersByDevice] KO! " + errorMessage);
                return null;
            }
        }

        #endregion

        #region Virtual Configuration Interface
        /// <summary>
        /// Live view into the primary connector. The getter has no try block, so if the instance
        /// was created without the VirtualConfiguration flag it throws NullReferenceException
        /// instead of returning null.
        /// </summary>
        public BTInstallation VCBTInstallation
        {
            get
            {
                return ConnectorInterface.BTInstallation;
            }
        }

        /// <summary>
        /// Flat device list of the primary connector, returned as the same collection object the
        /// connector exposes.
        /// </summary>
        public SafeObservableCollection<BTDevice> VCBTFlatPlant
        {

            get
            {
                return ConnectorInterface.BTFlatPlant;
            }
        }

        /// <summary>
        /// Flat plant view of ConnectorInterface2. It requires the VirtualConfigurationSecondary
        /// flag at creation and throws otherwise.
        /// </summary>
        public SafeObservableCollection<BTDevice> VCBTFlatPlant2
        {

            get
            {
                return ConnectorInterface2.BTFlatPlant;
            }
        }

        /// <summary>
        /// Shortcut that targets the primary connector.
        /// </summary>
        public bool VCInit(string databasePath, string projectPath, string pathWorking, string loggingPath, int logLevel, ref string errorMessage)
        {
            return VCInit(Databases.VirtualConfiguration, databasePath, projectPath, pathWorking, loggingPath, logLevel, ref errorMessage);
        }

        /// <summary>
        /// Configures paths and logging on the chosen connector and then calls Init. A non-NoError
        /// code is turned into errorMessage through the enum value's name, with a false return.
        /// </summary>
        public bool VCInit(Databases databaseToUse, string databasePath, string projectPath, string pathWorking, string loggingPath, int logLevel, ref string errorMessage)
        {
            try
            {
                LogManager.Log("[DatabaseManager][VCInit] DB: " + databaseToUse);
                LogManager.Log("[DatabaseManager][VCInit] dbToUse.DBPathMHPrj: " + projectPath);
                LogManager.Log("[DatabaseManager][VCInit] dbToUse.DBPathMHCatalogue: " + databasePath);
                LogManager.Log("[DatabaseManager][VCInit] dbToUse.PathWorking: " + pathWorking);
                LogManager.Log("[DatabaseManager][VCInit] dbToUse.PathLogging: " + loggingPath);

                errorMessage = string.Empty;

                // Only the exact value VirtualConfiguration selects the primary connector. Every
                // other value, including combinations such as LIBRARY_DATABASE (0x07), selects
                // ConnectorInterface2. VCNewProject, VCLoadProject and VCCompareProjects use the
                // same rule.
                ConnectorInterface dbToUse = databaseToUse == Databases.VirtualConfiguration ? ConnectorInterface : ConnectorInterface2;

                // The catalogue path, project path and logging path are always overwritten, even
                // with null or empty strings.
                dbToUse.DBPathMHCatalogue = databasePath;
                dbToUse.DBPathMHPrj = projectPath;
                dbToUse.PathLogging = loggingPath;

                // A null or empty pathWorking leaves the connector's current PathWorking
                // untouched.
                if (!string.IsNullOrEmpty(pathWorking))
                {
                    dbToUse.PathWorking = pathWorking;
                }

                // Only two levels reach the connector: 0 stays 0, and any other input, such as 2
                // or -1, becomes 1.
                dbToUse.Logging = logLevel == 0 ? 0 : 1; // 0 = nessuno - 1 = Base - 2 = Avanzato

                // Init is called only after every property above has been assigned. Its
                // enResultInit code is the only success signal apart from exceptions.
                var result = dbToUse.Init();

                if (result != ConnectorInterface.enResultInit.NoError)
                {
                    errorMessage = result.ToString();
                    LogManager.Log("[DatabaseManager][VCInit] KO! " + errorMessage);
                    return false;
                }

                LogManager.Log("[DatabaseManager][VCInit] OK");
                return true;
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                LogManager.Log("[DatabaseManager][VCInit] KO! " + errorMessage);
                return false;
            }
        }

        /// <summary>
        /// Shortcut that targets the primary connector.
        /// </summary>
        public bool VCNewProject(string name, string ver, Guid projectGuid, out string errorMessage)
        {
            return VCNewProject(Databases.VirtualConfiguration, name, ver, projectGuid, out errorMessage);
        }

        /// <summary>
        /// Creates a project on the connector picked by the VCInit selection rule, passing name,
        /// version string and GUID through unchanged.
        /// </summary>
        public bool VCNewProject(Databases databaseToUse, string name, string ver, Guid projectGuid, out string errorMessage)
        {
            try
            {
                LogManager.Log("[DatabaseManager][VCNewProject] DB: " + databaseToUse + " - projectGuid: " + projectGuid);
                _startTime = DateTime.Now;
                errorMessage = string.Empty;

                ConnectorInterface dbToUse = databaseToUse == Databases.VirtualConfiguration ? ConnectorInterface : ConnectorInterface2;

                // Success means exactly enNewProject.NoError. Any other code is reported by its
                // name in errorMessage.
                var result = dbToUse.NewProject(name, ver, projectGuid);

                if (result != ConnectorInterface.enNewProject.NoError)
                {
                    errorMessage = result.ToString();
                    LogManager.Log("[DatabaseManager][VCNewProject] KO! " + errorMessage);
                    return false;
                }

                var perf = string.Empty;

                if (PerfCheck)
                {
                    perf = ShowPerf();
                }

                LogManager.Log("[DatabaseManager][VCNewProject] OK " + perf);

                return true;
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                LogManager.Log("[DatabaseManager][VCNewProject] KO! " + errorMessage);
                return false;
            }
        }


        /// <summary>
        /// Shortcut that targets the primary connector.
        /// </summary>
        public bool VCLoadProject(string fileName, out string errorMessage)
        {
            return VCLoadProject(Databases.VirtualConfiguration, fileName, out errorMessage);
        }

        /// <summary>
        /// Loads fileName on the chosen connector. A non-NoError enLoadProject code becomes
        /// errorMessage and a false return.
        /// </summary>
        public bool VCLoadProject(Databases databaseToUse, string fileName, out string errorMessage)
        {
            try
            {
                LogManager.Log("[DatabaseManager][VCLoadProject] fileName: " + fileName);
                _startTime = DateTime.Now;

                var projectGuid = Guid.Empty;
                errorMessage = string.Empty;

                ConnectorInterface dbToUse = databaseToUse == Databases.VirtualConfiguration ? ConnectorInterface : ConnectorInterface2;

                var result = dbToUse.LoadProject(fileName, ref projectGuid);

                if (result != ConnectorInterface.enLoadProject.NoError)
                {
                    errorMessage = result.ToString();
                    LogManager.Log("[DatabaseManager][VCLoadProject] KO! " + errorMessage);
                    return false;
                }

                var perf = string.Empty;

                if (PerfCheck)
                {
                    perf = ShowPerf();
                }

                LogManager.Log("[DatabaseManager][VCLoadProject] OK " + perf);
                return true;
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                LogManager.Log("[DatabaseManager][VCLoadProject] KO! " + errorMessage);
                return false;
            }
        }

        /// <summary>
        /// Always uses the primary connector, unlike VCNewProject and VCLoadProject, which accept a
        /// Databases selector.
        /// </summary>
        public bool VCCloseProject(string fileName, out string errorMessage)
        {
            try
            {
                LogManager.Log("[DatabaseManager][VCCloseProject] fileName: " + fileName);
                _startTime = DateTime.Now;

                errorMessage = string.Empty;
                var result = ConnectorInterface.CloseProject(fileName);

                if (result != ConnectorInterface.enCloseProject.NoError)
                {
                    errorMessage = result.ToString();
                    LogManager.Log("[DatabaseManager][VCCloseProject] KO! " + errorMessage);
                    return false;
                }

                var perf = string.Empty;

                if (PerfCheck)
                {
                    perf = ShowPerf();
                }

                LogManager.Log("[DatabaseManager][VCCloseProject] OK " + perf);
                return true;
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                LogManager.Log("[DatabaseManager][VCCloseProject] KO! " + errorMessage);
                return false;
            }
        }

        /// <summary>
        /// Adds a catalogue device to the open project and returns the object ID the connector
        /// assigns. Any failure, whether a result code or an exception, returns -1, so errorMessage
        /// is the reliable failure signal.
        /// </summary>
        public int VCNewDeviceByIdDevice(int deviceId, out string errorMessage)
        {
            try
            {
                LogManager.Log("[DatabaseManager][VCNewDeviceByIdDevice] deviceId: " + deviceId);
                _startTime = DateTime.Now;

                errorMessage = string.Empty;
                var idNewObject = 1;

                // The starting value 1 is only what is passed by ref. On success the value the
                // connector writes back is returned; on failure it is discarded.
                var result = ConnectorInterface.NewDevice(deviceId, ref idNewObject);

                if (result != ConnectorInterface.enRetriveNewDevice.NoError)
                {
                    errorMessage = result.ToString();
                    LogManager.Log("[DatabaseManager][VCNewDeviceByIdDevice] KO! " + errorMessage);
                    return -1;
                }

                var perf = string.Empty;

                if (PerfCheck)
                {
                    perf = ShowPerf();
                }

                LogManager.Log("[DatabaseManager][VCNewDeviceByIdDevice] OK " + perf);
                return idNewObject;
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                LogManager.Log("[DatabaseManager][VCNewDeviceByIdDevice] KO! " + errorMessage);
                return -1;
            }
        }
        
        /// <summary>
        /// Reads a project device by runtime ID. The connector fills btDevice by ref, and null is
        /// returned for any non-NoError code or exception.
        /// </summary>
        public BTDevice VCReadDeviceByIdRTDevice(int idRtDevice, out string errorMessage)
        {
            try
            {
                LogManager.Log("[DatabaseManager][VCReadDeviceByIdRTDevice] idRtDevice: " + idRtDevice);
                _startTime = DateTime.Now;
                errorMessage = string.Empty;

                BTDevice btDevice = null;
                var result = ConnectorInterface.ReadDeviceDetail(idRtDevice, ref btDevice);

                if (result != ConnectorInterface.enReadDeviceDetail.NoError)
                {
                    errorMessage = result.ToString();
                    LogManager.Log("[DatabaseManager][VCReadDeviceByIdRTDevice] KO! " + errorMessage);
                    return null;
                }

                var perf = string.Empty;

                if (PerfCheck)
                {
                    perf = ShowPerf();
                }

                LogManager.Log("[DatabaseManager][VCReadDeviceByIdRTDevice] OK " + perf);
                return btDevice;
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                LogManager.Log("[DatabaseManager][VCReadDeviceByIdRTDevice] KO! " + errorMessage);
                return null;
            }
        }

        /// <summary>
        /// Deletes the project device with that runtime ID on the primary connector. Returns true
        /// only for NoError.
        /// </summary>
        public bool VCDeleteDeviceByIdRTDevice(int idRtDevice, out string errorMessage)
        {
            try
            {
                LogManager.Log("[DatabaseManager][VCDeleteDeviceByIdRTDevice] idRtDevice: " + idRtDevice);
                _startTime = DateTime.Now;
                errorMessage = string.Empty;

                var result = ConnectorInterface.DeleteDevice(idRtDevice);

                if (result != ConnectorInterface.enDeleteDevice.NoError)
                {
                    errorMessage = result.ToString();
                    LogManager.Log("[DatabaseManager][VCDeleteDeviceByIdRTDevice] KO! " + errorMessage);
                    return false;
                }

                var perf = string.Empty;

                if (PerfCheck)
                {
                    perf = ShowPerf();
                }

                LogManager.Log("[DatabaseManager][VCDeleteDeviceByIdRTDevice] OK " + perf);
                return true;
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                LogManager.Log("[DatabaseManager][VCDeleteDeviceByIdRTDevice] KO! " + errorMessage);
                return false;
            }
        }

        /// <summary>
        /// Reads one system by runtime ID, using the same ref-fill and null-on-failure pattern as
        /// VCReadDeviceByIdRTDevice.
        /// </summary>
        public BTSystem VCReadSystemByIdRTSystem(int idRtSystem, out string errorMessage)
        {
            try
            {
                LogManager.Log("[DatabaseManager][VCReadSystemByIdRTSystem] idRtSystem: " + idRtSystem);
                _startTime = DateTime.Now;
                errorMessage = string.Empty;

                BTSystem btSystem = null;
                var result = ConnectorInterface.ReadSystem(idRtSystem, ref btSystem);

                if (result != ConnectorInterface.enReadSystem.NoError)
                {
                    errorMessage = result.ToString();
                    LogManager.Log("[DatabaseManager][VCReadSystemByIdRTSystem] KO! " + errorMessage);
                    return null;
                }

                var perf = string.Empty;

                if (PerfCheck)
                {
                    perf = ShowPerf();
                }

                LogManager.Log("[DatabaseManager][VCReadSystemByIdRTSystem] OK " + perf);
                return btSystem;
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                LogManager.Log("[DatabaseManager][VCReadSystemByIdRTSystem] KO! " + errorMessage);
                return null;
            }
        }

        /// <summary>
        /// Reads one bus by runtime ID. Returns null with errorMessage set when the code is not
        /// NoError.
        /// </summary>
        public BTBus VCReadBusByIdRTBus(int idRtBus, out string errorMessage)
        {
            try
            {
                LogManager.Log("[DatabaseManager][VCReadBusByIdRTBus] idRtBus: " + idRtBus);
                _startTime = DateTime.Now;
                errorMessage = string.Empty;

                BTBus btBus = null;
                var result = ConnectorInterface.ReadBus(idRtBus, ref btBus);

                if (result != ConnectorInterface.enReadBus.NoError)
                {
                    errorMessage = result.ToString();
                    LogManager.Log("[DatabaseManager][VCReadBusByIdRTBus] KO! " + errorMessage);
                    return null;
                }

                var perf = string.Empty;

                if (PerfCheck)
                {
                    perf = ShowPerf();
                }

                LogManager.Log("[DatabaseManager][VCReadBusByIdRTBus] OK " + perf);
                return btBus;
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                LogManager.Log("[DatabaseManager][VCReadBusByIdRTBus] KO! " + errorMessage);
                return null;
            }
        }

        /// <summary>
        /// Reads one room by runtime ID into a Room the connector fills by ref.
        /// </summary>
        public Room VCReadRoomByIdRTRoom(int idRtRoom, out string errorMessage)
        {
            try
            {
                LogManager.Log("[DatabaseManager][VCReadRoomByIdRTRoom] idRtRoom: " + idRtRoom);
                _startTime = DateTime.Now;
                errorMessage = string.Empty;

                Room room = null;
                var result = ConnectorInterface.ReadRoom(idRtRoom, ref room);

                if (result != ConnectorInterface.enReadRoom.NoError)
                {
                    errorMessage = result.ToString();
                    LogManager.Log("[DatabaseManager][VCReadRoomByIdRTRoom] KO! " + errorMessage);
                    return null;
                }

                var perf = string.Empty;

                if (PerfCheck)
                {
                    perf = ShowPerf();
                }

                LogManager.Log("[DatabaseManager][VCReadRoomByIdRTRoom] OK " + perf);
                return room;
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                LogManager.Log("[DatabaseManager][VCReadRoomByIdRTRoom] KO! " + errorMessage);
                return null;
            }
        }

        /// <summary>
        /// Asks the connector to evaluate device and returns the BTDevice the connector produces by
        /// ref, not the input object. A null device throws at the log line and comes back as null
        /// with the exception message.
        /// </summary>
        public BTDevice VCEvaluateDeviceVirtToAdvConf(BTDevice device, out string errorMessage)
        {
            try
            {
                LogManager.Log("[DatabaseManager][VCEvaluateDeviceVirtToAdvConf] device: " + device.Code);
                _startTime = DateTime.Now;
                errorMessage = string.Empty;

                BTDevice btDevice = null;
                var result = ConnectorInterface.EvaluateDeviceVirtToAdvConf(device, ref btDevice);

                if (result != ConnectorInterface.enEvaluateDeviceVirtToAdvConf.NoError)
                {
                    errorMessage = result.ToString();
                    LogManager.Log("[DatabaseManager][VCEvaluateDeviceVirtToAdvConf] KO! " + errorMessage);
                    return null;
                }

                var perf = string.Empty;

                if (PerfCheck)
                {
                    perf = ShowPerf();
                }

                LogManager.Log("[DatabaseManager][VCEvaluateDeviceVirtToAdvConf] OK " + perf);
                return btDevice;
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                LogManager.Log("[DatabaseManager][VCEvaluateDeviceVirtToAdvConf] KO! " + errorMessage);
                return null;
            }
        }

        /// <summary>
        /// Same shape as VCEvaluateDeviceVirtToAdvConf, but calls EvaluateDeviceAdvToAdvConf.
        /// </summary>
        public BTDevice VCEvaluateDeviceAdvToAdvConf(BTDevice device, out string errorMessage)
        {
            try
            {
                LogManager.Log("[DatabaseManager][VCEvaluateDeviceAdvToAdvConf] device: " + device.Code);
                _startTime = DateTime.Now;
                errorMessage = string.Empty;

                BTDevice btDevice = null;
                var result = ConnectorInterface.EvaluateDeviceAdvToAdvConf(device, ref btDevice);

                if (result != ConnectorInterface.enEvaluateDeviceAdvToAdvConf.NoError)
                {
                    errorMessage = result.ToString();
                    LogManager.Log("[DatabaseManager][VCEvaluateDeviceAdvToAdvConf] KO! " + errorMessage);
                    return null;
                }

                var perf = string.Empty;

                if (PerfCheck)
                {
                    perf = ShowPerf();
                }

                LogManager.Log("[DatabaseManager][VCEvaluateDeviceAdvToAdvConf] OK " + perf);
                return btDevice;
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                LogManager.Log("[DatabaseManager][VCEvaluateDeviceAdvToAdvConf] KO! " + errorMessage);
                return null;
            }
        }

        /// <summary>
        /// Same shape again, calling EvaluateKeyObjectToHiddenConf. The result is the connector's
        /// output device, or null on any failure.
        /// </summary>
        public BTDevice VCEvaluateKeyObjectToHiddenConf(BTDevice device, out string errorMessage)
        {
            try
            {
                LogManager.Log("[DatabaseManager][VCEvaluateKeyObjectToHiddenConf] device: " + device.Code);
                _startTime = DateTime.Now;
                errorMessage = string.Empty;

                BTDevice btDevice = null;
                var result = ConnectorInterface.EvaluateKeyObjectToHiddenConf(device, ref btDevice);

                if (result != ConnectorInterface.enEvaluateKeyObjectToHiddenConf.NoError)
                {
                    errorMessage = result.ToString();
                    LogManager.Log("[DatabaseManager][VCEvaluateKeyObjectToHiddenConf] KO! " + errorMessage);
                    return null;
                }

                var perf = string.Empty;

                if (PerfCheck)
                {
                    perf = ShowPerf();
                }

                LogManager.Log("[DatabaseManager][VCEvaluateKeyObjectToHiddenConf] OK " + perf);
                return btDevice;
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                LogManager.Log("[DatabaseManager][VCEvaluateDeviceAdvToAdvConf] KO! " + errorMessage);
                return null;
            }
        }

        /// <summary>
        /// Pushes the whole BTDevice to the primary connector through UpdateDevice(device). Started
        /// is raised before any work, and Ended always follows from finally, so listeners can
        /// bracket the update.
        /// </summary>
        public bool VCUpdateDeviceWithoutContext(BTDevice device, bool forceReseletion, out string errorMessage)
        {
            try
            {
                // Raised inside the try, so an exception from a Started handler is caught, turned
                // into errorMessage, and still followed by Ended.
                if (VCUpdateDeviceStarted != null)
                {
                    VCUpdateDeviceStarted(this, new EventArgs());
                }
                LogManager.Log("[DatabaseManager][VCUpdateDeviceWithoutContext] device: " + device.Code);
                _startTime = DateTime.Now;
                errorMessage = string.Empty;

                // This overload receives the full object, so every field the connector reads from
                // it is written, not only the identifiers.
                var result = ConnectorInterface.UpdateDevice(device);

                if (result != ConnectorInterface.enRetriveUpdateDevice.NoError)
                {
                    errorMessage = result.ToString();
                    LogManager.Log("[DatabaseManager][VCUpdateDeviceWithoutContext] KO! " + errorMessage);
                    return false;
                }

                var perf = string.Empty;

                if (PerfCheck)
                {
                    perf = ShowPerf();
                }

                LogManager.Log("[DatabaseManager][VCUpdateDeviceWithoutContext] OK " + perf);
                return true;
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                LogManager.Log("[DatabaseManager][VCUpdateDeviceWithoutContext] KO! " + errorMessage);
                return false;
            }
                finally
                {
                    // Runs on every exit path, including the early false return, and always after
                    // errorMessage has been set.
                    if (VCUpdateDeviceEnded != null)
                    {
                        VCUpdateDeviceEnded(forceReseletion, new EventArgs());
                    }
                }
        }

        /// <summary>
        /// Variant that sends only the runtime ID, AID and user description to the connector
        /// instead of the whole object. The Started/Ended bracketing is identical.
        /// </summary>
        public bool VCUpdateDeviceWithContext(BTDevice device, bool forceReseletion, out string errorMessage)
        {
            try
            {
                if (VCUpdateDeviceStarted != null)
                {
                    VCUpdateDeviceStarted(this, new EventArgs());
                }
                LogManager.Log("[DatabaseManager][VCUpdateDeviceWithContext] device: " + device.Code);
                _startTime = DateTime.Now;
                errorMessage = string.Empty;

                // Any other changes made to the device object in memory are not passed on by this
                // call.
                var result = ConnectorInterface.UpdateDevice(device.ID_RT_Device, device.AID, device.User_Desc);

                if (result != ConnectorInterface.enRetriveUpdateDevice.NoError)
                {
                    errorMessage = result.ToString();
                    LogManager.Log("[DatabaseManager][VCUpdateDeviceWithContext] KO! " + errorMessage);
                    return false;
                }

                var perf = string.Empty;

                if (PerfCheck)
                {
                    perf = ShowPerf();
                }

                LogManager.Log("[DatabaseManager][VCUpdateDeviceWithContext] OK " + perf);
                return true;
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                LogManager.Log("[DatabaseManager][VCUpdateDeviceWithContext] KO! " + errorMessage);
                return false;
            }
                finally
                {
                    if (VCUpdateDeviceEnded != null)
                    {
                        VCUpdateDeviceEnded(forceReseletion, new EventArgs());
                    }
                }
           
        }

        /// <summary>
        /// Updates the device by runtime ID under a ConfigModeEnum. The full primary flat plant is
        /// logged before and after the connector call, so the call's effect on that collection can
        /// be compared in the log.
        /// </summary>
        public bool VCUpdateDeviceByConfigMode(BTDevice device, ConfigModeEnum configModeEnum, bool forceReseletion, out string errorMessage)
        {
            try
            {
                if (VCUpdateDeviceStarted != null)
                {
                    VCUpdateDeviceStarted(this, new EventArgs());
                }
                LogManager.Log("[DatabaseManager][VCUpdateDeviceByConfigMode] device: " + device.Code);
                _startTime = DateTime.Now;
                errorMessage = string.Empty;

                LogManager.Log("###1 CONTROLLO DEI DATI PRIMA DELLA CHIAMATA ad ConnectorInterface.UpdateDevice()");
                LogManager.Log("ConnectorInterface.BTFlatPlant:");
                // Each snapshot logs every item's position, Code, Name and ID_RT_Device. index is
                // reset to 0 before the second pass, so both snapshots number from zero; a
                // three-device plant yields indexes 0, 1 and 2 both times.
                int index = 0;
                foreach (var item in ConnectorInterface.BTFlatPlant)
                {
                    LogManager.Log($"Collection index:{index++} - Code:{item.Code} - Name:{item.Name} - ID_RT_Device:{item.ID_RT_Device}");
                }

                LogManager.Log("###2 START CHIAMATA ad ConnectorInterface.UpdateDevice()");
                // The connector receives only the runtime ID and the mode, so the other fields of
                // device are used just for logging.
                var result = ConnectorInterface.UpdateDevice(device.ID_RT_Device, configModeEnum);
                LogManager.Log("###3 END CHIAMATA ad ConnectorInterface.UpdateDevice()");

                LogManager.Log("###4 CONTROLLO DEI DATI DOPO LA CHIAMATA ad ConnectorInterface.UpdateDevice()");
                LogManager.Log("ConnectorInterface.BTFlatPlant:");
                index = 0;
                foreach (var item in ConnectorInterface.BTFlatPlant)
                {
                    LogManager.Log($"Collection index:{index++} - Code:{item.Code} - Name:{item.Name} - ID_RT_Device:{item.ID_RT_Device}");
                }

                // The result is checked only after the second snapshot, so the after-state is
                // logged even when the update failed.
                if (result != ConnectorInterface.enRetriveUpdateDevice.NoError)
                {
                    errorMessage = result.ToString();
                    LogManager.Log("[DatabaseManager][VCUpdateDeviceByConfigMode] KO! " + errorMessage);
                    return false;
                }

                var perf = string.Empty;

                if (PerfCheck)
                {
                    perf = ShowPerf();
                }

                LogManager.Log("[DatabaseManager][VCUpdateDeviceByConfigMode] OK " + perf);
                return true;
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                LogManager.Log("[DatabaseManager][VCUpdateDeviceByConfigMode] KO! " + errorMessage);
                return false;
            }
                finally
                {
                    if (VCUpdateDeviceEnded != null)
                    {
                        VCUpdateDeviceEnded(forceReseletion, new EventArgs());
                    } 
                }
        }

        /// <summary>
        /// Unlike VCReadDeviceByIdRTDevice, a new BTDevice is passed by ref instead of null. The
        /// object returned is whatever the connector leaves in device.
        /// </summary>
        public BTDevice VCReadDeviceDetails(int idRtDevice, out string errorMessage)
        {
            try
            {
                LogManager.Log("[DatabaseManager][VCReadDeviceDetails] idRtDevice: " + idRtDevice);
                _startTime = DateTime.Now;
                errorMessage = string.Empty;

                var device = new BTDevice();
                var result = ConnectorInterface.ReadDeviceDetail(idRtDevice, ref device);

                if (result != ConnectorInterface.enReadDeviceDetail.NoError)
                {
                    errorMessage = result.ToString();
                    LogManager.Log("[DatabaseManager][VCReadDeviceDetails] KO! " + result);
                    return null;
                }

                var perf = string.Empty;

                if (PerfCheck)
                {
                    perf = ShowPerf();
                }

                LogManager.Log("[DatabaseManager][VCReadDeviceDetails] OK " + perf);
                return device;
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                LogManager.Log("[DatabaseManager][VCReadDeviceDetails] KO! " + ex.Message);
                return null;
            }
        }

        /// <summary>
        /// Reads a key object by runtime ID. A fresh KeyObject is passed by ref and returned on
        /// NoError.
        /// </summary>
        public KeyObject VCReadKeyObjectDetails(int idRtKeyObject, out string errorMessage)
        {
            try
            {
                LogManager.Log("[DatabaseManager][VCReadKeyObjectDetails] idRtKeyObject: " + idRtKeyObject);
                _startTime = DateTime.Now;
                errorMessage = string.Empty;

                var keyObject = new KeyObject();
                var result = ConnectorInterface.ReadKeyObjectDetail(idRtKeyObject, ref keyObject);

                if (result != ConnectorInterface.enReadKeyObjectDetail.NoError)
                {
                    errorMessage = result.ToString();
                    LogManager.Log("[DatabaseManager][VCReadKeyObjectDetails] KO! " + result);
                    return null;
                }

                var perf = string.Empty;

                if (PerfCheck)
                {
                    perf = ShowPerf();
                }

                LogManager.Log("[DatabaseManager][VCReadKeyObjectDetails] OK " + perf);
                return keyObject;
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                LogManager.Log("[DatabaseManager][VCReadKeyObjectDetails] KO! " + ex.Message);
                return null;
            }
        }

        /// <summary>
        /// Returns the key object's error-history status. NotApply is both the starting value and
        /// the exception fallback, while on a non-NoError code the status the connector left is
        /// returned; callers therefore check errorMessage, not the status, to detect failure.
        /// </summary>
        public Error_History_StatusEnum VCReadKeyOStatus(KeyObject keyObject, out string errorMessage)
        {
            try
            {
                // ID_RT_Object is the only field read from keyObject. A null keyObject throws here
                // and yields NotApply.
                LogManager.Log("[DatabaseManager][VCReadKeyOStatus] keyObject ID_RT_Object: " + keyObject.ID_RT_Object );
                _startTime = DateTime.Now;
                errorMessage = string.Empty;

                var status = Error_History_StatusEnum.NotApply;
                var result = ConnectorInterface.ReadKeyOStatus(keyObject.ID_RT_Object, ref status);

                if (result != ConnectorInterface.enResultErrorHistory.NoError)
                {
                    errorMessage = result.ToString();
                    LogManager.Log("[DatabaseManager][VCReadKeyOStatus] KO! " + result);
                    return status;
                }

                var perf = string.Empty;

                if (PerfCheck)
                {
                    perf = ShowPerf();
                }

                LogManager.Log("[DatabaseManager][VCReadKeyOStatus] OK " + perf);
                return status;
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                LogManager.Log("[DatabaseManager][VCReadKeyOStatus] KO! " + ex.Message);
                return Error_History_StatusEnum.NotApply;
            }
        }

        /// <summary>
        /// Sends only ID_RT_Object and Enable to the connector. The method returns nothing, so an
        /// empty errorMessage is the only sign of success.
        /// </summary>
        public void VCUpdateKeyObject(KeyObject keyObject, out string errorMessage)
        {
            try
            {
                LogManager.Log("[DatabaseManager][VCUpdateKeyObject] keyObject: " + keyObject);
                _startTime = DateTime.Now;
                errorMessage = string.Empty;

                // Any other change to the KeyObject in memory is not written by this call.
                var result = ConnectorInterface.UpdateKeyObject(keyObject.ID_RT_Object, keyObject.Enable);

                if (result != ConnectorInterface.enUpdateKeyObject.NoError)
                {
                    errorMessage = result.ToString();
                    LogManager.Log("[DatabaseManager][VCUpdateKeyObject] KO! " + result);
                    return;
                }

                var perf = string.Empty;

                if (PerfCheck)
                {
                    perf = ShowPerf();
                }

                LogManager.Log("[DatabaseManager][VCUpdateKeyObject] OK " + perf);
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                LogManager.Log("[DatabaseManager][VCUpdateKeyObject] KO! " + ex.Message);
            }
        }

        /// <summary>
        /// Fills slot and keyObjects by ref from ListAllowedKeyObject4Device for idDevice. The
        /// caller's references go straight to the connector, so after a failure they hold whatever
        /// the connector left in them.
        /// </summary>
        public void VCRetrieveDeviceKeyO(int  idDevice, ref List<int> slot, ref List<CatalogueKeyObject> keyObjects, out string errorMessage)
        {
            try
            {
                LogManager.Log("[DatabaseManager][VCRetrieveDeviceKeyO] idDevice: " + idDevice);
                _startTime = DateTime.Now;
                errorMessage = string.Empty;

                var result = ConnectorInterface.ListAllowedKeyObject4Device(idDevice, ref slot, ref keyObjects);

                if (result != ConnectorInterface.enRetriveListAllowedKeyObject4Device.NoError)
                {
                    errorMessage = result.ToString();
                    LogManager.Log("[DatabaseManager][VCRetrieveDeviceKeyO] KO! " + errorMessage);
                    return;
                }

                var perf = string.Empty;

                if (PerfCheck)
                {
                    perf = ShowPerf();
                }

                LogManager.Log("[DatabaseManager][VCRetrieveDeviceKeyO] OK " + perf);
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                LogManager.Log("[DatabaseManager][VCRetrieveDeviceKeyO] KO! " + errorMessage);
            }
        }

        /// <summary>
        /// Fills cat by ref with the catalogue detail of key object keyO for idDevice. Success is
        /// signalled only by an empty errorMessage.
        /// </summary>
        public void VCRetrieveKeyOCatalogueDetail(int keyO, int idDevice, ref CatalogueKeyObject cat, out string errorMessage )
        {
            try
            {
                LogManager.Log("[DatabaseManager][VCRetrieveKeyOCatalogueDetail] keyO: " + keyO + " , idDevice: "  + idDevice  );
                _startTime = DateTime.Now;
                errorMessage = string.Empty;

                var result = ConnectorInterface.RetriveKeyobjectCatalogueDetail(keyO, idDevice, ref cat);

                if (result != ConnectorInterface.enRetriveKeyobjectCatalogueDetail.NoError)
                {
                    errorMessage = result.ToString();
                    LogManager.Log("[DatabaseManager][VCRetrieveKeyOCatalogueDetail] KO! " + errorMessage);
                    return;
                }

                var perf = string.Empty;

                if (PerfCheck)
                {
                    perf = ShowPerf();
                }

                LogManager.Log("[DatabaseManager][VCRetrieveKeyOCatalogueDetail] OK " + perf);
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                LogManager.Log("[DatabaseManager][VCRetrieveKeyOCatalogueDetail] KO! " + errorMessage);
            }
        } 

        /// <summary>
        /// Synchronous import of the file at mhzPath; guid receives the GUID the connector writes
        /// by ref. guid is set to Guid.Empty before the call and again in the catch, because an out
        /// parameter must be assigned on every path.
        /// </summary>
        public bool VCImportMhz(string mhzPath, out Guid  guid,  out string errorMessage)
        {
            try
            {
                LogManager.Log("[DatabaseManager][VCImportMhz] mhzPath: " + mhzPath);
                _startTime = DateTime.Now;
                errorMessage = string.Empty;
                guid = Guid.Empty;

                // On a non-NoError code, guid keeps whatever value the connector left in it.
                var result = ConnectorInterface.ImportMHZ(mhzPath , ref guid);

                if (result != ConnectorInterface.enImportMHZ.NoError)
                {
                    errorMessage = result.ToString();
                    LogManager.Log("[DatabaseManager][VCImportMhz] KO! " + errorMessage);
                    return false;
                }

                var perf = string.Empty;

                if (PerfCheck)
                {
                    perf = ShowPerf();
                }

                LogManager.Log("[DatabaseManager][VCImportMhz] OK " + perf);
                return true;
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                LogManager.Log("[DatabaseManager][VCImportMhz] KO! " + errorMessage);
                guid = Guid.Empty;
                return false;
            }
        }

        /// <summary>
        /// Starts the import without waiting or catching. Completion arrives on
        /// ConnectorInterface.AsyncResult, which ConnectorInterface_AsyncResult forwards as
        /// ConnectorInterfaceAsyncResultReturned, and exceptions thrown while starting reach the
        /// caller.
        /// </summary>
        public void VCImportMhzAsynch(string mhzPath)
        {
            LogManager.Log("[DatabaseManager][VCImportMhzAsynch] mhzPath: " + mhzPath);
            ConnectorInterface.ImportMHZAsync(mhzPath);
        }

        /// <summary>
        /// Synchronous export of the open project to mhzPath. Returns true only when ExportMHZ
        /// returns NoError.
        /// </summary>
        public bool VCExportMhz(string mhzPath, out string errorMessage)
        {
            try
            {
                LogManager.Log("[DatabaseManager][VCExportMhz] mhzPath: " + mhzPath);
                _startTime = DateTime.Now;
                errorMessage = string.Empty;

                var result = ConnectorInterface.ExportMHZ(mhzPath);

                if (result != ConnectorInterface.enExportMHZ.NoError)
                {
                    errorMessage = result.ToString();
                    LogManager.Log("[DatabaseManager][VCExportMhz] KO! " + errorMessage);
                    return false;
                }

                var perf = string.Empty;

                if (PerfCheck)
                {
                    perf = ShowPerf();
                }

                LogManager.Log("[DatabaseManager][VCExportMhz] OK " + perf);
                return true;
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                LogManager.Log("[DatabaseManager][VCExportMhz] KO! " + errorMessage);
                return false;
            }
        }

        /// <summary>
        /// Asynchronous counterpart of VCExportMhz, completing through the same event path as
        /// VCImportMhzAsynch.
        /// </summary>
        public void VCExportMhzAsynch(string mhzPath)
        {
            LogManager.Log("[DatabaseManager][VCExportMhzAsynch] mhzPath: " + mhzPath);
            ConnectorInterface.ExportMHZAsync(mhzPath);
        }

        /// <summary>
        /// The list wrappers share one rule: a non-NoError code still returns the list, empty or
        /// partly filled by the connector, while an exception returns null. Callers therefore test
        /// errorMessage, not the list, to detect a failed result.
        /// </summary>
        public List<BTBus> VCGetListBus(out string errorMessage)
        {
            try
            {
                // The list is created before the connector call, so the ref argument is never null
                // going in.
                var busList = new List<BTBus>();

                LogManager.Log("[DatabaseManager][VCGetListBus]");
                _startTime = DateTime.Now;
                errorMessage = string.Empty;

                // The connector fills busList in place through the ref argument.
                var result = ConnectorInterface.ListBus(ref busList);

                if (result != ConnectorInterface.enListBus.NoError)
                {
                    errorMessage = result.ToString();
                    LogManager.Log("[DatabaseManager][VCGetListBus] KO! " + result);
                    return busList;
                }

                var perf = string.Empty;

                if (PerfCheck)
                {
                    perf = ShowPerf();
                }

                LogManager.Log("[DatabaseManager][VCGetListBus] OK " + perf);
                return busList;
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                LogManager.Log("[DatabaseManager][VCGetListBus] KO! " + ex.Message);
                return null;
            }
        }

        /// <summary>
        /// Lists the systems on bus idRTBus, following the list-wrapper rule described for
        /// VCGetListBus.
        /// </summary>
        public List<BTSystem> VCGetListSystem(int idRTBus, out string errorMessage)
        {
            try
            {
                var systemList = new List<BTSystem>();

                LogManager.Log("[DatabaseManager][VCGetListSystem] idRTBus: " + idRTBus);
                _startTime = DateTime.Now;
                errorMessage = string.Empty;

                var result = ConnectorInterface.ListSystem(idRTBus, ref systemList);

                if (result != ConnectorInterface.enListSystem.NoError)
                {
                    errorMessage = result.ToString();
                    LogManager.Log("[DatabaseManager][VCGetListSystem] KO! " + result);
                    return systemList;
                }

                var perf = string.Empty;

                if (PerfCheck)
                {
                    perf = ShowPerf();
                }

                LogManager.Log("[DatabaseManager][VCGetListSystem] OK " + perf);
                return systemList;
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                LogManager.Log("[DatabaseManager][VCGetListSystem] KO! " + ex.Message);
                return null;
            }
        }

        /// <summary>
        /// Lists the collections of system idRTSystem, following the same list-wrapper rule.
        /// </summary>
        public List<BTCollection> VCGetListCollection(int idRTSystem, out string errorMessage)
        {
            try
            {
                var collectionList = new List<BTCollection>();

                LogManager.Log("[DatabaseManager][VCGetListCollection] idRTSystem: " + idRTSystem);
                _startTime = DateTime.Now;
                errorMessage = string.Empty;

                var result = ConnectorInterface.ListCollection(idRTSystem, ref collectionList);

                if (result != ConnectorInterface.enListCollection.NoError)
                {
                    errorMessage = result.ToString();
                    LogManager.Log("[DatabaseManager][VCGetListCollection] KO! " + result);
                    return collectionList;
                }

                var perf = string.Empty;

                if (PerfCheck)
                {
                    perf = ShowPerf();
                }

                LogManager.Log("[DatabaseManager][VCGetListCollection] OK " + perf);
                return collectionList;
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                LogManager.Log("[DatabaseManager][VCGetListCollection] KO! " + ex.Message);
                return null;
            }
        }

        /// <summary>
        /// Lists every room of the open project on the primary connector.
        /// </summary>
        public List<Room> VCGetListRoom(out string errorMessage)
        {
            try
            {
                var roomList = new List<Room>();

                LogManager.Log("[DatabaseManager][VCGetListRoom]");
                _startTime = DateTime.Now;
                errorMessage = string.Empty;

                var result = ConnectorInterface.ListRoom(ref roomList);

                if (result != ConnectorInterface.enListRoom.NoError)
                {
                    errorMessage = result.ToString();
                    LogManager.Log("[DatabaseManager][VCGetListRoom] KO! " + result);
                    return roomList;
                }

                var perf = string.Empty;

                if (PerfCheck)
                {
                    perf = ShowPerf();
                }

                LogManager.Log("[DatabaseManager][VCGetListRoom] OK " + perf);
                return roomList;
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                LogManager.Log("[DatabaseManager][VCGetListRoom] KO! " + ex.Message);
                return null;
            }
        }

        /// <summary>
        /// Lists the devices placed in room idRTRoom through ListDeviceByRoom, whose result code is
        /// an enListDevice.
        /// </summary>
        public List<BTDevice> VCGetListDeviceForRoom(int idRTRoom, out string errorMessage)
        {
            try
            {
                var deviceList = new List<BTDevice>();

                LogManager.Log("[DatabaseManager][VCGetListDeviceForRoom] idRTRoom: " + idRTRoom);
                _startTime = DateTime.Now;
                errorMessage = string.Empty;

                var result = ConnectorInterface.ListDeviceByRoom(idRTRoom, ref deviceList);

                if (result != ConnectorInterface.enListDevice.NoError)
                {
                    errorMessage = result.ToString();
                    LogManager.Log("[DatabaseManager][VCGetListDeviceForRoom] KO! " + result);
                    return deviceList;
                }

                var perf = string.Empty;

                if (PerfCheck)
                {
                    perf = ShowPerf();
                }

                LogManager.Log("[DatabaseManager][VCGetListDeviceForRoom] OK " + perf);
                return deviceList;
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                LogManager.Log("[DatabaseManager][VCGetListDeviceForRoom] KO! " + ex.Message);
                return null;
            }
        }

        /// <summary>
        /// Lists the key objects of collection idRTCollection, following the same list-wrapper
        /// rule.
        /// </summary>
        public List<KeyObject> VCGetListKeyObjectForCollection(int idRTCollection, out string errorMessage)
        {
            try
            {
                var keyObjectList = new List<KeyObject>();

                LogManager.Log("[DatabaseManager][VCGetListKeyObjectForCollection] idRTCollection: " + idRTCollection);
                _startTime = DateTime.Now;
                errorMessage = string.Empty;

                var result = ConnectorInterface.ListKeyObjectByCollection(idRTCollection, ref keyObjectList);

                if (result != ConnectorInterface.enListKeyObjectByCollection.NoError)
                {
                    errorMessage = result.ToString();
                    LogManager.Log("[DatabaseManager][VCGetListKeyObjectForCollection] KO! " + result);
                    return keyObjectList;
                }

                var perf = string.Empty;

                if (PerfCheck)
                {
                    perf = ShowPerf();
                }

                LogManager.Log("[DatabaseManager][VCGetListKeyObjectForCollection] OK " + perf);
                return keyObjectList;
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                LogManager.Log("[DatabaseManager][VCGetListKeyObjectForCollection] KO! " + ex.Message);
                return null;
            }
        }

        /// <summary>
        /// Writes the gateway's runtime ID, firmware and hardware versions, both diagnostic
        /// bitmasks and Password through the six-argument UpdateDevice overload. There is no return
        /// value, so callers read errorMessage to learn the outcome.
        /// </summary>
        public void VCSavePasswordForGateway(BTDevice device, out string errorMessage)
        {
            try
            {
                // The log line includes ID_Device and ID_RT_Device but not the password.
                LogManager.Log("[DatabaseManager][VCSavePasswordForGateway] Gateway " + device.ID_Device + " with ID_RT_Device: " + device.ID_RT_Device);
                _startTime = DateTime.Now;
                errorMessage = string.Empty;

                // Only these six values are sent, so other edits to the device object are not
                // persisted by this call.
                var result = ConnectorInterface.UpdateDevice(device.ID_RT_Device, device.Fw_Ver, device.Hw_Ver, device.diag_BitMask_A, device.diag_BitMask_B, device.Password);

                if (result != ConnectorInterface.enRetriveUpdateDevice.NoError)
                {
                    errorMessage = result.ToString();
                    LogManager.Log("[DatabaseManager][VCSavePasswordForGateway] KO! " + result);
                }

                var perf = string.Empty;

                if (PerfCheck)
                {
                    perf = ShowPerf();
                }

                LogManager.Log("[DatabaseManager][VCSavePasswordForGateway] OK " + perf);
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                LogManager.Log("[DatabaseManager][VCSavePasswordForGateway] KO! " + ex.Message);
            }
        }

        /// <summary>
        /// Creates a room, with the connector writing the new room's runtime ID into idRtRoom by
        /// ref; the incoming value is what gets logged. roomType and roomFloor may be null and are
        /// passed through as such.
        /// </summary>
        public void VCNewRoom(string userDescr, int? roomType, int? roomFloor, out string errorMessage, ref int idRtRoom)
        {
            try
            {
                LogManager.Log("[DatabaseManager][VCNewRoom] ID_RT_ROOM: " + idRtRoom + ", Room type: " + roomType + ", Description: " + userDescr);
                _startTime = DateTime.Now;
                errorMessage = string.Empty;

                // Failure is reported only through a non-empty errorMessage; idRtRoom then holds
                // whatever the connector left in it.
                var result = ConnectorInterface.NewRoom(userDescr, roomType, roomFloor, ref idRtRoom);

                if (result != ConnectorInterface.enNewRoom.NoError)
                {
                    errorMessage = result.ToString();
                    LogManager.Log("[DatabaseManager][VCNewRoom] KO! " + result);
                }

                var perf = string.Empty;

                if (PerfCheck)
                {
                    perf = ShowPerf();
                }

                LogManager.Log("[DatabaseManager][VCNewRoom] OK " + perf);
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                LogManager.Log("[DatabaseManager][VCNewRoom] KO! " + ex.Message);
            }
        }

        /// <summary>
        /// Updates the description, type and floor of an existing room, forwarding nullable type
        /// and floor as given.
        /// </summary>
        public void VCUpdateRoom(int idRtRoom, string userDescr, int? roomType, int? roomFloor, out string errorMessage)
        {
            try
            {
                LogManager.Log("[DatabaseManager][VCUpdateRoom] ID_RT_ROOM: " + idRtRoom + ", Room type: " + roomType + ", Description: " + userDescr);
                _startTime = DateTime.Now;
                errorMessage = string.Empty;


                var result = ConnectorInterface.UpdateRoom(idRtRoom, userDescr, roomType, roomFloor);

                if (result != ConnectorInterface.enUpdateRoom.NoError)
                {
                    errorMessage = result.ToString();
                    LogManager.Log("[DatabaseManager][VCUpdateRoom] KO! " + result);
                }

                var perf = string.Empty;

                if (PerfCheck)
                {
                    perf = ShowPerf();
                }

                LogManager.Log("[DatabaseManager][VCUpdateRoom] OK " + perf);
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                LogManager.Log("[DatabaseManager][VCUpdateRoom] KO! " + ex.Message);
            }
        }

        /// <summary>
        /// Deletes room idRtRoom. Failure is reported only through errorMessage.
        /// </summary>
        public void VCDeleteRoom(int idRtRoom, out string errorMessage)
        {
            try
            {
                LogManager.Log("[DatabaseManager][VCDeleteRoom] ID_RT_ROOM: " + idRtRoom);
                _startTime = DateTime.Now;
                errorMessage = string.Empty;
                
                var result = ConnectorInterface.DeleteRoom(idRtRoom);

                if (result != ConnectorInterface.enDeleteRoom.NoError)
                {
                    errorMessage = result.ToString();
                    LogManager.Log("[DatabaseManager][VCDeleteRoom] KO! " + result);
                }

                var perf = string.Empty;

                if (PerfCheck)
                {
                    perf = ShowPerf();
                }

                LogManager.Log("[DatabaseManager][VCDeleteRoom] OK " + perf);
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                LogManager.Log("[DatabaseManager][VCDeleteRoom] KO! " + ex.Message);
            }
        }

        /// <summary>
        /// From here on the list wrappers start from null rather than an empty list, so a failed
        /// code can also return null, not only an exception.
        /// </summary>
        public List<CatalogueBTFamily> VCListFamilies(out string errorMessage)
        {
            try
            {
                LogManager.Log("[DatabaseManager][VCListFamilies]");
                _startTime = DateTime.Now;
                errorMessage = string.Empty;

                List<CatalogueBTFamily> families = null;
                var result = ConnectorInterface.ListFamilies(ref families);

                if (result != ConnectorInterface.enListFamilies.NoError)
                {
                    errorMessage = result.ToString();
                    LogManager.Log("[DatabaseManager][VCListFamilies] KO! " + errorMessage);
                    return families;
                }

                var perf = string.Empty;

                if (PerfCheck)
                {
                    perf = ShowPerf();
                }

                LogManager.Log("[DatabaseManager][VCListFamilies] OK " + perf);
                return families;
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                LogManager.Log("[DatabaseManager][VCListFamilies] KO! " + errorMessage);
                return null;
            }
        }

        /// <summary>
        /// Lists all devices of the open project through ListDevice.
        /// </summary>
        public List<BTDevice> VCGetProjectDevices(out string errorMessage)
        {
            try
            {
                LogManager.Log("[DatabaseManager][VCGetProjectDevices]");
                _startTime = DateTime.Now;
                errorMessage = string.Empty;

                List<BTDevice> devices = null;
                var result = ConnectorInterface.ListDevice(ref devices);

                if (result != ConnectorInterface.enListDevice.NoError)
                {
                    errorMessage = result.ToString();
                    LogManager.Log("[DatabaseManager][VCGetProjectDevices] KO! " + errorMessage);
                    return devices;
                }

                var perf = string.Empty;

                if (PerfCheck)
                {
                    perf = ShowPerf();
                }

                LogManager.Log("[DatabaseManager][VCGetProjectDevices] OK " + perf);
                return devices;
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                LogManager.Log("[DatabaseManager][VCGetProjectDevices] KO! " + errorMessage);
                return null;
            }
        }

        /// <summary>
        /// Compares deviceIn with the device idRTDevice on the connector picked by the VCInit
        /// selection rule. Only the outcome is reported, through errorMessage.
        /// </summary>
        public void VCCompareProjects(Databases databaseToUse, BTDevice deviceIn, int idRTDevice, out string errorMessage)
        {
            try
            {
                LogManager.Log("[DatabaseManager][VCCompareProjects]");
                _startTime = DateTime.Now;
                errorMessage = string.Empty;

                ConnectorInterface dbToUse = databaseToUse == Databases.VirtualConfiguration ? ConnectorInterface : ConnectorInterface2;

                // No comparison data is returned to the caller; whatever the connector records
                // stays inside it.
                var result = dbToUse.DeviceCompare(deviceIn, idRTDevice);

                if (result != ConnectorInterface.enDeviceCompare.NoError)
                {
                    errorMessage = result.ToString();
                    LogManager.Log("[DatabaseManager][VCCompareProjects] KO! " + errorMessage);
                    return;
                }

                var perf = string.Empty;

                if (PerfCheck)
                {
                    perf = ShowPerf();
                }

                LogManager.Log("[DatabaseManager][VCCompareProjects] OK " + perf);
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                LogManager.Log("[DatabaseManager][VCCompareProjects] KO! " + errorMessage);
            }
        }

        /// <summary>
        /// Lists the output buses available through interface object idRTObject.
        /// </summary>
        public List<BTBus> VCListBusOutByInterface(int idRTObject, out string errorMessage)
        {
            try
            {
                LogManager.Log("[DatabaseManager][VCListBusOutByInterface]");
                _startTime = DateTime.Now;
                errorMessage = string.Empty;

                List<BTBus> busses = null;
                var result = ConnectorInterface.ListBusOutByInterface(idRTObject, ref busses);

                if (result != ConnectorInterface.enListBusOutByInterface.NoError)
                {
                    errorMessage = result.ToString();
                    LogManager.Log("[DatabaseManager][VCListBusOutByInterface] KO! " + result);
                    return busses;
                }

                var perf = string.Empty;

                if (PerfCheck)
                {
                    perf = ShowPerf();
                }

                LogManager.Log("[DatabaseManager][VCListBusOutByInterface] OK " + perf);
                return busses;
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                LogManager.Log("[DatabaseManager][VCListBusOutByInterface] KO! " + ex.Message);
                return null;
            }
        }

        /// <summary>
        /// Assigns output bus idRTbusOut to interface object idRTObject.
        /// </summary>
        public void VCUpdateInterface(int idRTObject, int idRTbusOut, out string errorMessage)
        {
            try
            {
                LogManager.Log("[DatabaseManager][VCUpdateInterface]");
                _startTime = DateTime.Now;
                errorMessage = string.Empty;

                var result = ConnectorInterface.UpdateInterface(idRTObject, idRTbusOut);

                if (result != ConnectorInterface.enUpdateInterface.NoError)
                {
                    errorMessage = result.ToString();
                    LogManager.Log("[DatabaseManager][VCUpdateInterface] KO! " + result);
                    return;
                }

                var perf = string.Empty;

                if (PerfCheck)
                {
                    perf = ShowPerf();
                }

                LogManager.Log("[DatabaseManager][VCUpdateInterface] OK " + perf);
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                LogManager.Log("[DatabaseManager][VCUpdateInterface] KO! " + ex.Message);
            }
        }

        /// <summary>
        /// Lists the bus catalogue, starting from null like VCListFamilies.
        /// </summary>
        public List<CatalogueBTBus> VCListBusCatalogue(out string errorMessage)
        {
            try
            {
                LogManager.Log("[DatabaseManager][VCListBusCatalogue]");
                _startTime = DateTime.Now;
                errorMessage = string.Empty;

                List<CatalogueBTBus> busses = null;
                var result = ConnectorInterface.ListBusCatalogue(ref busses);

                if (result != ConnectorInterface.enRetriveListBusCatalogue.NoError)
                {
                    errorMessage = result.ToString();
                    LogManager.Log("[DatabaseManager][VCListBusCatalogue] KO! " + result);
                    return busses;
                }

                var perf = string.Empty;

                if (PerfCheck)
                {
                    perf = ShowPerf();
                }

                LogManager.Log("[DatabaseManager][VCListBusCatalogue] OK " + perf);
                return busses;
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                LogManager.Log("[DatabaseManager][VCListBusCatalogue] KO! " + ex.Message);
                return null;
            }
        }

        /// <summary>
        /// Creates a bus and returns the ID the connector writes by ref. id starts at -1; a failed
        /// code returns whatever the connector left there, while an exception returns -1.
        /// </summary>
        public int VCNewBus(int busType, int level, string userDesc, out string errorMessage)
        {
            try
            {
                LogManager.Log("[DatabaseManager][VCNewBus]");
                _startTime = DateTime.Now;
                errorMessage = string.Empty;

                int id = -1;
                var result = ConnectorInterface.NewBus(busType, level, userDesc, ref id);

                if (result != ConnectorInterface.enNewBus.NoError)
                {
                    errorMessage = result.ToString();
                    LogManager.Log("[DatabaseManager][VCNewBus] KO! " + result);
                    return id;
                }

                var perf = string.Empty;

                if (PerfCheck)
                {
                    perf = ShowPerf();
                }

                LogManager.Log("[DatabaseManager][VCNewBus] OK " + perf);
                return id;
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                LogManager.Log("[DatabaseManager][VCNewBus] KO! " + ex.Message);
                return -1;
            }
        }

        /// <summary>
        /// Deletes bus id. There is no return value.
        /// </summary>
        public void VCDeleteBus(int id, out string errorMessage)
        {
            try
            {
                LogManager.Log("[DatabaseManager][VCDeleteBus]");
                _startTime = DateTime.Now;
                errorMessage = string.Empty;

                var result = ConnectorInterface.DeleteBus(id);

                if (result != ConnectorInterface.enDeleteBus.NoError)
                {
                    errorMessage = result.ToString();
                    LogManager.Log("[DatabaseManager][VCDeleteBus] KO! " + result);
                    return;
                }

                var perf = string.Empty;

                if (PerfCheck)
                {
                    perf = ShowPerf();
                }

                LogManager.Log("[DatabaseManager][VCDeleteBus] OK " + perf);
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                LogManager.Log("[DatabaseManager][VCDeleteBus] KO! " + ex.Message);
            }
        }

        /// <summary>
        /// Changes the description of bus id.
        /// </summary>
        public void VCUpdateBus(int id, string descr, out string errorMessage)
        {
            try
            {
                LogManager.Log("[DatabaseManager][VCUpdateBus]");
                _startTime = DateTime.Now;
                errorMessage = string.Empty;

                var result = ConnectorInterface.UpdateBus(id, descr);

                if (result != ConnectorInterface.enUpdateBus.NoError)
                {
                    errorMessage = result.ToString();
                    LogManager.Log("[DatabaseManager][VCUpdateBus] KO! " + result);
                    return;
                }

                var perf = string.Empty;

                if (PerfCheck)
                {
                    perf = ShowPerf();
                }

                LogManager.Log("[DatabaseManager][VCUpdateBus] OK " + perf);
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                LogManager.Log("[DatabaseManager][VCUpdateBus] KO! " + ex.Message);
            }
        }

        /// <summary>
        /// Lists the system catalogue through ListSystems, starting from null.
        /// </summary>
        public List<CatalogueBTSystem> VCListSystemCatalogue(out string errorMessage)
        {
            try
            {
                LogManager.Log("[DatabaseManager][VCListSystemCatalogue]");
                _startTime = DateTime.Now;
                errorMessage = string.Empty;

                List<CatalogueBTSystem> systems = null;
                var result = ConnectorInterface.ListSystems(ref systems);

                if (result != ConnectorInterface.enRetriveListSystems.NoError)
                {
                    errorMessage = result.ToString();
                    LogManager.Log("[DatabaseManager][VCListSystemCatalogue] KO! " + result);
                    return systems;
                }

                var perf = string.Empty;

                if (PerfCheck)
                {
                    perf = ShowPerf();
                }

                LogManager.Log("[DatabaseManager][VCListSystemCatalogue] OK " + perf);
                return systems;
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                LogManager.Log("[DatabaseManager][VCListSystemCatalogue] KO! " + ex.Message);
                return null;
            }
        }

        /// <summary>
        /// Creates a system on bus busSystem from catalogue system idSystem and returns its new ID,
        /// using the same -1 convention as VCNewBus.
        /// </summary>
        public int VCNewSystem(int busSystem, int idSystem, string userDesc, out string errorMessage)
        {
            try
            {
                LogManager.Log("[DatabaseManager][VCNewSystem]");
                _startTime = DateTime.Now;
                errorMessage = string.Empty;

                int id = -1;
                var result = ConnectorInterface.NewSystem(busSystem, idSystem, userDesc, ref id);

                if (result != ConnectorInterface.enNewSystem.NoError)
                {
                    errorMessage = result.ToString();
                    LogManager.Log("[DatabaseManager][VCNewSystem] KO! " + result);
                    return id;
                }

                var perf = string.Empty;

                if (PerfCheck)
                {
                    perf = ShowPerf();
                }

                LogManager.Log("[DatabaseManager][VCNewSystem] OK " + perf);
                return id;
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                LogManager.Log("[DatabaseManager][VCNewSystem] KO! " + ex.Message);
                return -1;
            }
        }

        /// <summary>
        /// Changes the description of system id.
        /// </summary>
        public void VCUpdateSystem(int id, string descr, out string errorMessage)
        {
            try
            {
                LogManager.Log("[DatabaseManager][VCUpdateSystem]");
                _startTime = DateTime.Now;
                errorMessage = string.Empty;

                var result = ConnectorInterface.UpdateSystem(id, descr);

                if (result != ConnectorInterface.enUpdateSystem.NoError)
                {
                    errorMessage = result.ToString();
                    LogManager.Log("[DatabaseManager][VCUpdateSystem] KO! " + result);
                    return;
                }

                var perf = string.Empty;

                if (PerfCheck)
                {
                    perf = ShowPerf();
                }

                LogManager.Log("[DatabaseManager][VCUpdateSystem] OK " + perf);
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                LogManager.Log("[DatabaseManager][VCUpdateSystem] KO! " + ex.Message);
            }
        }

        /// <summary>
        /// Deletes system id. Failure is visible only in errorMessage.
        /// </summary>
        public void VCDeleteSystem(int id, out string errorMessage)
        {
            try
            {
                LogManager.Log("[DatabaseManager][VCDeleteSystem]");
                _startTime = DateTime.Now;
                errorMessage = string.Empty;

                var result = ConnectorInterface.DeleteSystem(id);

                if (result != ConnectorInterface.enDeleteSystem.NoError)
                {
                    errorMessage = result.ToString();
                    LogManager.Log("[DatabaseManager][VCDeleteSystem] KO! " + result);
                    return;
                }

                var perf = string.Empty;

                if (PerfCheck)
                {
                    perf = ShowPerf();
                }

                LogManager.Log("[DatabaseManager][VCDeleteSystem] OK " + perf);
            }
            catch (Exception ex)
            {
                errorMessage = ex.Message;
                LogManager.Log("[DatabaseManager][VCDeleteSystem] KO! " + ex.Message);
            }
        }
        #endregion Virtual Configuration Interface

        #region ConnectorInterface EventHandlers
        /// <summary>
        /// Converts the connector's dictionary callback into the public event. The first value in
        /// the dictionary's enumeration order becomes the message, and every later value becomes a
        /// positional parameter.
        /// </summary>
        private void ConnectorInterface_AsyncResult(ConnectorInterface.enAsyncResultAction asyncAction, bool result, Dictionary<string, object> parameter)
        {
            LogManager.Log(string.Format("[DatabaseManager][ConnectorInterface_AsyncResult] asyncAction: {0} - result: {1}", asyncAction, result));
            // Returns after logging, without building anything, when there are no subscribers.
            if (ConnectorInterfaceAsyncResultReturned != null)
            {
                string message = string.Empty;
                var parameters = new List<object>();

                // Example: values ["enNoError", 5, "a"] give message "enNoError", parameters [5,
                // "a"], resultOk true and resultWarning false. An empty dictionary gives an empty
                // message, no parameters and both flags false.
                var pList = parameter.Values.ToList();
                if (pList.Count > 0)
                {
                    // ToString() turns a non-string value, such as an enum, into its name, so the
                    // substring tests below can match it.
                    message = pList[0].ToString();

                    parameters = new List<object>();
                    if (pList.Count > 1)
                    {
                        // Starts at 1 because index 0 was consumed as the message.
                        for (var i = 1; i < pList.Count; i++)
                        {
                            parameters.Add(pList[i]);
                        }
                    }
                }

                // A result name reads enNoError or its alias NoError.
                ConnectorInterfaceAsyncResultReturned((int)asyncAction, message.Contains("NoError"), message.Contains("WithWarning"), message, parameters);
            }
        }
        #endregion ConnectorInterface EventHandlers

        #region Private Methods

        /// <summary>
        /// Stops the clock and formats the time since _startTime as whole milliseconds, truncated
        /// by the int cast. Example: 255.9 ms elapsed returns "255ms". DateTime.Now is wall-clock
        /// time, so a clock adjustment between start and stop changes the figure.
        /// </summary>
        private string ShowPerf()
        {
            _stopTime = DateTime.Now;
            TimeSpan duration = _stopTime - _startTime;
            var perf = string.Format("{0}ms", (int)duration.TotalMilliseconds);
            return perf;
        }

        #endregion Private Methods
    }
}
