/*
 * Asks a connected device for its linguistic group and skin through a command session and reports
 * the outcome through a COM-visible event. IdentificationExtra calls getInfoExtra, which gets the
 * core, builds the session with createSession, subscribes to the controller's error and result
 * events, and executes it. If the core is not connected, the event is raised at once with
 * ConnectionFailed. The result handler closes the controller, reads the returned command queue
 * into the shared devInfoExtra and vr objects, and raises the event. DevInfoExtraData, LGroup and
 * DevSkin hold nullable values with Get methods for COM callers, while ValidationInfoExtra and
 * ValidationExtraResult carry validation options and the outcome.
 */
using System;
using Nit.Pelsario.Comm.Core;
using Nit.Pelsario.Comm.SessionManager;
using Nit.Pelsario.Comm.Command;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.UpdateLib
{
    [Guid("00FC633F-C450-4F69-947E-03A7C5A84044"), ClassInterface(ClassInterfaceType.AutoDual), ComSourceInterfaces(typeof(IDeviceInformationExtraEvents))]
    public class DeviceInformationExtra
    {
        #region Members
        /// <summary>
        /// Reported in ValidationExtraResult.Error. The shown code sets ConnectionFailed,
        /// GenericError and IncompleteSession, and None is the value after a reset.
        /// </summary>
        [Guid("3cc6951c-0f4d-48fe-bf61-c0b09cf3ef90")]
        public enum DeviceError
        {
            None = 0x00,
            ConnectionFailed = 0x01,
            GenericError = 0x02,
            IncompleteSession = 0x03,
            Version = 0x04,
            State = 0x05,
            ModObj = 0x06
        }

        /// <summary>
        /// ErrorCause is the error's string form on a session error and an empty string on every
        /// other path.
        /// </summary>
        [Guid("0a985c95-86da-4713-ae3f-7d8dee9d6192")]
        public delegate void OnDeviceInformationExtraResultEventHandler(DevInfoExtraData DevInfoExtra, ValidationExtraResult ValidationExtraResult, string ErrorCause);

        /// <summary>
        /// Raised from the not-connected branch and from both controller handlers. If the result
        /// handler receives a queue with zero items, no branch matches and no event is raised.
        /// </summary>
        [DispId(2)]
        public event OnDeviceInformationExtraResultEventHandler OnDeviceInformationExtraResult;
        [ComVisible(false)]
        private Core core;
        [ComVisible(false)]
        private SessionController sc;
        [ComVisible(false)]
        private Session session;
        [ComVisible(false)]
        private DevInfoExtraData devInfoExtra = new DevInfoExtraData();
        [ComVisible(false)]
        private ValidationInfoExtra valInfoExtra;
        [ComVisible(false)]
        private ValidationExtraResult vr = new ValidationExtraResult();
        /// <summary>
        /// Read only while the session is built, so it must be set before IdentificationExtra to
        /// take effect. When true, the skin reply is expected in its extended form, which also
        /// carries the two colour values.
        /// </summary>
        [ComVisible(false)]
        public bool ExtendedResponseSkin = false;
        #endregion

        #region Methods
        /// <summary>
        /// Passes no validation options. The outcome arrives only through
        /// OnDeviceInformationExtraResult, not as a return value.
        /// </summary>
        [DispId(3)]
        public void IdentificationExtra()
        {
            getInfoExtra(null);
        }

        /// <summary>
        /// Both handlers call this before raising the event, and it unsubscribes them so the
        /// controller cannot call back into this instance again. A second call does nothing because
        /// sc is cleared.
        /// </summary>
        [DispId(5)]
        public void Close()
        {
            if (sc != null)
            {
                sc.Close(session);
                sc.OnSessionError -= new SessionController.OnSessionErrorEventHandler(sc_OnSessionError);
                sc.OnSessionResult -= new SessionController.OnSessionResultEventHandler(sc_OnSessionResult);
                sc = null;
            }
        }

        [ComVisible(false)]
        private void getInfoExtra(ValidationInfoExtra InfoExtra)
        {
            valInfoExtra = InfoExtra;
            // The core is fetched again on every call, so the connection state is checked at
            // request time.
            core = CoreFactory.GetCore();
            if (core.IsConnected)
            {
                // A new controller and session are made for each request and stored in fields so
                // Close can reach them later.
                sc = new SessionController();
                session = createSession(sc);
                try
                {
                    // Handlers are attached before Execute so a result raised during execution is
                    // not missed.
                    sc.OnSessionError += new SessionController.OnSessionErrorEventHandler(sc_OnSessionError);
                    sc.OnSessionResult += new SessionController.OnSessionResultEventHandler(sc_OnSessionResult);
                    sc.Execute(session);
                }
                catch (Exception e)
                {
                    // Exceptions from subscribing or executing reach the caller, and no event is
                    // raised for them here.
                    throw e;
                }
            }
            else
            {
                // No session is created in this branch. Both objects are cleared so no data from
                // an earlier request is reported alongside ConnectionFailed.
                devInfoExtra.ResetFields();
                vr.ResetFields();
                vr.Error = DeviceError.ConnectionFailed;
                if (OnDeviceInformationExtraResult != null)
                {
                    OnDeviceInformationExtraResult(devInfoExtra, vr, "");
                }
            }
        }

        [ComVisible(false)]
        private Session createSession(SessionController sc)
        {
            // The command order matters: the connection attempt comes first, then each request is
            // followed by the receive item that holds its reply. The result handler finds those
            // replies by message name.
            Session session = sc.CreateSession("DeviceInfoExtra");
            session.AddCommandFromType("ExecuteTryConnection", SessionItem.DirectionType.Execute, true);
            session.AddCommandFromType("AskLingGroup", SessionItem.DirectionType.Execute, false);
            session.AddCommandFromType("ResponseLingGroup", SessionItem.DirectionType.Receive, false);
            session.AddCommandFromType("AskSkin", SessionItem.DirectionType.Execute, false);
            // Only one of the two skin receive items is queued. The result handler recognises
            // either one.
            if (ExtendedResponseSkin == true)
            {
                session.AddCommandFromType("ResponseSkinEx", SessionItem.DirectionType.Receive, false);
            }
            else
            {
                session.AddCommandFromType("ResponseSkin", SessionItem.DirectionType.Receive, false);
            }
            return session;
        }

        [ComVisible(false)]
        private void sc_OnSessionError(Core.Error error)
        {
            // Close runs first so the controller is detached before the event reaches subscribers.
            // The error's string form becomes the cause passed to them.
            Close();
            devInfoExtra.ResetFields();
            vr.ResetFields();
            vr.Error = DeviceError.GenericError;
            if (OnDeviceInformationExtraResult != null)
            {
                OnDeviceInformationExtraResult(devInfoExtra, vr, error.ToString());
            }
        }

        [ComVisible(false)]
        private void sc_OnSessionResult(Session sessionResult)
        {
            // Closing here releases the session before the queue is read, which relies on the
            // passed sessionResult still holding its items.
            Close();
            // A queue holding exactly one item is reported as ConnectionFailed, with both objects
            // cleared.
            if (sessionResult.CommandsQueue.Count == 1)
            {
                devInfoExtra.ResetFields();
                vr.ResetFields();
                vr.Error = DeviceError.ConnectionFailed;
                if (OnDeviceInformationExtraResult != null)
                {
                    OnDeviceInformationExtraResult(devInfoExtra, vr, "");
                }
            }
            else if (sessionResult.CommandsQueue.Count > 1)
            {
                // ExecuteOk false with more than one item falls to IncompleteSession below.
                if (sessionResult.ExecuteOk == true)
                {
                    // On success only vr is reset. devInfoExtra keeps its previous values unless a
                    // matching reply overwrites them below.
                    vr.ResetFields();
                    foreach (SessionItem item in sessionResult.CommandsQueue)
                    {
                        // Messages are told apart by searching their string form for the receive
                        // command name, then cast to the matching message type.
                        if (item.Message.ToString().IndexOf("ResponseLingGroup") >= 0)
                        {
                            LingGroup lingGroup = (LingGroup)item.Message;
                            // Each byte is wrapped as a non-null nullable, so all five LGroup Get
                            // methods return true after this reply.
                            devInfoExtra.LingGroup = new LGroup((byte?)lingGroup.BtLinguisticGroupCode, (byte?)lingGroup.Version, (byte?)lingGroup.Release, (byte?)lingGroup.Build, (byte?)lingGroup.TotLangNum);
                        }
                        else
                        {
                            // ResponseSkinEx must be tested before ResponseSkin because the longer
                            // name contains the shorter one. If the order were reversed, an
                            // extended reply would take the short branch and lose its colours.
                            if (item.Message.ToString().IndexOf("ResponseSkinEx") >= 0)
                            {
                                Skin skinEx = (Skin)item.Message;
                                devInfoExtra.Skin = new DevSkin((byte?)skinEx.BTSkinCode, (byte?)skinEx.Version, (byte?)skinEx.Release, (byte?)skinEx.Build, (uint?)skinEx.BGColor, (uint?)skinEx.FGColor);

                            }
                            else if (item.Message.ToString().IndexOf("ResponseSkin") >= 0)
                            {
                                Skin skin = (Skin)item.Message;
                                // The basic skin reply has no colours, so Bg and Fg stay null and
                                // GetBg and GetFg return false.
                                devInfoExtra.Skin = new DevSkin((byte?)skin.BTSkinCode, (byte?)skin.Version, (byte?)skin.Release, (byte?)skin.Build, null, null);
                            }
                        }
                    }
                    if (valInfoExtra != null)
                    {
                        switch (valInfoExtra.NoCheck)
                        {
                            case ValidationInfoExtra.Check.CheckAll:

                                break;
                            case ValidationInfoExtra.Check.SkipVersion:

                                break;
                            case ValidationInfoExtra.Check.SkipVersionObjectModel:

                                break;
                            case ValidationInfoExtra.Check.SkipStatus:

                                break;
                            case ValidationInfoExtra.Check.SkipAll:

                                break;
                        }
                        // IsValid follows Error: None gives Valid, and any other value gives
                        // NotValid.
                        if (vr.Error == DeviceError.None)
                        {
                            vr.IsValid = ValidationExtraResult.ValidationExtra.Valid;
                        }
                        else
                        {
                            vr.IsValid = ValidationExtraResult.ValidationExtra.NotValid;
                        }
                    }
                    else
                    {
                        // With no options supplied, no validation outcome is computed.
                        vr.IsValid = ValidationExtraResult.ValidationExtra.NotRequested;
                    }
                    if (OnDeviceInformationExtraResult != null)
                    {
                        OnDeviceInformationExtraResult(devInfoExtra, vr, "");
                    }

                }
                else
                {
                    // Both objects are cleared so partial replies are not reported with
                    // IncompleteSession.
                    devInfoExtra.ResetFields();
                    vr.ResetFields();
                    vr.Error = DeviceError.IncompleteSession;
                    if (OnDeviceInformationExtraResult != null)
                    {
                        OnDeviceInformationExtraResult(devInfoExtra, vr, "");
                    }
                }
            }
        }
        #endregion

    }

    /// <summary>
    /// Holds the parsed replies. Both parts are null until a matching reply is read, and
    /// ResetFields clears them again.
    /// </summary>
    [Guid("c85446e5-aa93-4e14-8b59-ab877ad425d1"), ClassInterface(ClassInterfaceType.AutoDual)]
    public class DevInfoExtraData
    {
        #region Members
        [ComVisible(false)]
        private LGroup lingGroup;
        [ComVisible(false)]
        private DevSkin skin;

        [DispId(39)]
        public LGroup LingGroup
        {
            get { return lingGroup; }
            set { lingGroup = value; }
        }

        [DispId(44)]
        public DevSkin Skin
        {
            get { return skin; }
            set { skin = value; }
        }

        #endregion

        #region Methods
        public DevInfoExtraData()
        {
            ResetFields();
        }

        [DispId(15)]
        public void ResetFields()
        {
            lingGroup = null;
            skin = null;

        }
        #endregion
    }

    /// <summary>
    /// Validation options for a request. Init sets the module object, firmware version, device
    /// state and check mode, while LingGroup and DevSkin can only be set through their properties.
    /// </summary>
    [Guid("98f3fbb9-2262-4ada-a370-6d7d9eb7e67d"), ClassInterface(ClassInterfaceType.AutoDual)]
    public class ValidationInfoExtra
    {
        #region Enums
        [Guid("0e2de038-bdbd-468f-a9ae-b58b9745cd9c")]
        public enum Check
        {
            CheckAll,
            SkipVersion,
            SkipVersionObjectModel,
            SkipStatus,
            SkipAll
        }
        #endregion

        #region Members
        [ComVisible(false)]
        private short modObj;
        [ComVisible(false)]
        private VVRRBB fwVersion;
        [ComVisible(false)]
        private LGroup lingGroup;
        [ComVisible(false)]
        private LGroup devSkin;
        [ComVisible(false)]
        private byte deviceState;
        [ComVisible(false)]
        private Check noCheck;

        [DispId(20)]
        public short ModObj { get { return modObj; } set { modObj = value; } }        
        [DispId(21)]
        public VVRRBB FwVersion { get { return fwVersion; } set { fwVersion = value; } }
        [DispId(40)]
        public LGroup LingGroup { get { return lingGroup; } set { lingGroup = value; } }
        [DispId(400)]
        public LGroup DevSkin { get { return devSkin; } set { devSkin = value; } }
        [DispId(22)]
        public byte DeviceState { get { return deviceState; } set { deviceState = value; } }
        [DispId(23)]
        public Check NoCheck { get { return noCheck; } set { noCheck = value; } }
        #endregion

        #region Methods
        /// <summary>
        /// Leaves every field at its default, so NoCheck is CheckAll, the first enum value, and the
        /// references are null.
        /// </summary>
        public ValidationInfoExtra()
        {
        }

        /// <summary>
        /// Lets a COM caller pass the check mode as an int, which Init casts to Check.
        /// </summary>
        public ValidationInfoExtra(short modObj, VVRRBB fwVersion, byte deviceState, int noCheck)
        {
            Init(modObj, fwVersion, deviceState, noCheck);
        }

        [DispId(24)]
        public void Init(short modObj, VVRRBB fwVersion,byte deviceState, int noCheck)
        {
            this.modObj = modObj;
            this.fwVersion = fwVersion;
            this.deviceState = deviceState;
            // The cast does not validate its input: 2 becomes SkipVersionObjectModel, and a value
            // such as 9 is stored as an undefined Check value that no named case matches.
            this.noCheck = (Check)noCheck;
        }
        #endregion

    }

    /// <summary>
    /// Outcome passed with each event. Error says what failed, and IsValid says whether validation
    /// ran and passed.
    /// </summary>
    [Guid("2D538EDE-50CA-465E-B521-F04915EAEE49"), ClassInterface(ClassInterfaceType.AutoDual)]
    public class ValidationExtraResult
    {
        #region Enums
        [Guid("ebd580ce-dc8e-4330-a9ae-271ac1becd6f")]
        public enum ValidationExtra
        {
            Valid,
            NotValid,
            NotRequested
        }
        #endregion

        #region Members
        [ComVisible(false)]
        private ValidationExtra isValid;
        [ComVisible(false)]
        private DeviceInformationExtra.DeviceError error;
        [ComVisible(false)]
        private Boolean isDowngrade;
       
        [DispId(30)]
        public ValidationExtra IsValid { get { return isValid; } set { isValid = value; } }
        [DispId(31)]
        public DeviceInformationExtra.DeviceError Error { get { return error; } set { error = value; } }
        [DispId(32)]
        public Boolean IsDowngrade { get { return isDowngrade; } set { isDowngrade = value; } }
        #endregion

        #region Methods
        /// <summary>
        /// A new result starts as Valid with no error and no downgrade.
        /// </summary>
        public ValidationExtraResult()
        {
            ResetFields();
        }      

        /// <summary>
        /// Failure reports in DeviceInformationExtra set Error after this reset and leave IsValid
        /// at Valid, so Error is what separates them from a success.
        /// </summary>
        [DispId(33)]
        public void ResetFields() 
        {
            IsValid = ValidationExtra.Valid;
            error = DeviceInformationExtra.DeviceError.None;
            isDowngrade = false;
        }
        #endregion
    }

    /// <summary>
    /// Linguistic group values. Each is a nullable byte that is hidden from COM and exposed through
    /// a Get method instead, so COM clients can test whether it is present.
    /// </summary>
    [Guid("a239d4b9-c111-45ee-9800-2e6df9ab839e"), ClassInterface(ClassInterfaceType.AutoDual)]
    public class LGroup
    {

        #region Members
        [ComVisible(false)]
        private Nullable<byte> btlinggc;
        [ComVisible(false)]
        private Nullable<byte> version;
        [ComVisible(false)]
        private Nullable<byte> release;
        [ComVisible(false)]
        private Nullable<byte> build;
        [ComVisible(false)]
        private Nullable<byte> totlangnum;

        [ComVisible(false)]
        public Nullable<byte> Btlinggc { get { return btlinggc; } set { btlinggc = value; } }
        /// <summary>
        /// Returns true and the stored byte when set, for example 7 gives ret 7 and true. When
        /// unset it gives ret 0 and false, so the return value, not ret, tells a stored 0 from a
        /// missing one.
        /// </summary>
        [DispId(39)]
        public Boolean GetBtlinggc(out byte ret)
        {
            if (btlinggc != null)
            {
                ret = btlinggc.Value;
                return true;
            }
            else
            {
                ret = 0;
                return false;
            }
        }
        [ComVisible(false)]
        public Nullable<byte> Version { get { return version; } set { version = value; } }
        /// <summary>
        /// Same contract as GetBtlinggc, applied to the version value.
        /// </summary>
        [DispId(35)]
        public Boolean GetVersion(out byte ret)
        {
            if (version != null)
            {
                ret = version.Value;
                return true;
            }
            else
            {
                ret = 0;
                return false;
            }
        }
        [ComVisible(false)]
        public Nullable<byte> Release { get { return release; } set { release = value; } }
        [DispId(36)]
        public Boolean GetRelease(out byte ret)
        {
            if (release != null)
            {
                ret = release.Value;
                return true;
            }
            else
            {
                ret = 0;
                return false;
            }
        }
        [ComVisible(false)]
        public Nullable<byte> Build { get { return build; } set { build = value; } }
        [DispId(37)]
        public Boolean GetBuild(out byte ret)
        {
            if (build != null)
            {
                ret = build.Value;
                return true;
            }
            else
            {
                ret = 0;
                return false;
            }
        }
        [ComVisible(false)]
        public Nullable<byte> Totlangnum { get { return totlangnum; } set { totlangnum = value; } }
        /// <summary>
        /// Same contract, for the total number of languages.
        /// </summary>
        [DispId(40)]
        public Boolean GetTotlangnum(out byte ret)
        {
            if (totlangnum != null)
            {
                ret = totlangnum.Value;
                return true;
            }
            else
            {
                ret = 0;
                return false;
            }
        } 

        #endregion

        #region Methods
        /// <summary>
        /// Starts with every value unset, so every Get method returns false until Init or a setter
        /// runs.
        /// </summary>
        public LGroup()
        {
            Init(null, null, null, null, null);
        }

        public LGroup(Nullable<byte> btlinggc, Nullable<byte> version, Nullable<byte> release, Nullable<byte> build, Nullable<byte> totlangnum)
        {
            Init(btlinggc, version, release, build, totlangnum);
        }

        /// <summary>
        /// Overwrites all five values, including with nulls, so passing null clears a value that
        /// was set before.
        /// </summary>
        [DispId(38)]
        public void Init(Nullable<byte> btlinggc, Nullable<byte> version, Nullable<byte> release, Nullable<byte> build, Nullable<byte> totlangnum)
        {
            this.btlinggc = btlinggc;
            this.version = version;
            this.release = release;
            this.build = build;
            this.totlangnum = totlangnum;
        }
        #endregion
    }


    /// <summary>
    /// Skin values: four nullable bytes plus two nullable uint colours. The colours are filled only
    /// from the extended skin reply.
    /// </summary>
    [Guid("b0cca055-d00b-40cf-a394-685c2b40de09"), ClassInterface(ClassInterfaceType.AutoDual)]
    public class DevSkin
    {

        #region Members
        [ComVisible(false)]
        private Nullable<byte> id;
        [ComVisible(false)]
        private Nullable<byte> version;
        [ComVisible(false)]
        private Nullable<byte> release;
        [ComVisible(false)]
        private Nullable<byte> build;
        [ComVisible(false)]
        private Nullable<uint> bg;
        [ComVisible(false)]
        private Nullable<uint> fg;

        [ComVisible(false)]
        public Nullable<byte> Id { get { return id; } set { id = value; } }
        /// <summary>
        /// Returns true and the stored id when set, and otherwise ret 0 and false.
        /// </summary>
        [DispId(44)]
        public Boolean GetId(out byte ret)
        {
            if (id != null)
            {
                ret = id.Value;
                return true;
            }
            else
            {
                ret = 0;
                return false;
            }
        }
        [ComVisible(false)]
        public Nullable<byte> Version { get { return version; } set { version = value; } }
        [DispId(40)]
        public Boolean GetVersion(out byte ret)
        {
            if (version != null)
            {
                ret = version.Value;
                return true;
            }
            else
            {
                ret = 0;
                return false;
            }
        }
        [ComVisible(false)]
        public Nullable<byte> Release { get { return release; } set { release = value; } }
        [DispId(41)]
        public Boolean GetRelease(out byte ret)
        {
            if (release != null)
            {
                ret = release.Value;
                return true;
            }
            else
            {
                ret = 0;
                return false;
            }
        }
        [ComVisible(false)]
        public Nullable<byte> Build { get { return build; } set { build = value; } }
        [DispId(42)]
        public Boolean GetBuild(out byte ret)
        {
            if (build != null)
            {
                ret = build.Value;
                return true;
            }
            else
            {
                ret = 0;
                return false;
            }
        }
        [ComVisible(false)]
        public Nullable<uint> Bg { get { return bg; } set { bg = value; } }
        /// <summary>
        /// The colour is returned as a full uint. An unset colour and a stored 0 both give ret 0,
        /// and only the return value separates them.
        /// </summary>
        [DispId(45)]
        public Boolean GetBg(out uint ret)
        {
            if (bg != null)
            {
                ret = bg.Value;
                return true;
            }
            else
            {
                ret = 0;
                return false;
            }
        }
        [ComVisible(false)]
        public Nullable<uint> Fg { get { return fg; } set { fg = value; } }
        /// <summary>
        /// Same contract as GetBg, for the second colour.
        /// </summary>
        [DispId(46)]
        public Boolean GetFg(out uint ret)
        {
            if (fg != null)
            {
                ret = fg.Value;
                return true;
            }
            else
            {
                ret = 0;
                return false;
            }
        } 
        #endregion

        #region Methods
        /// <summary>
        /// Starts with all six values unset, so every Get method returns false.
        /// </summary>
        public DevSkin()
        {
            Init(null, null, null, null, null, null);
        }

        public DevSkin(Nullable<byte> id, Nullable<byte> version, Nullable<byte> release, Nullable<byte> build, Nullable<uint> bg, Nullable<uint> fg)
        {
            Init(id, version, release, build, bg, fg);
        }

        /// <summary>
        /// Replaces all six values at once. Passing null for bg and fg is how the basic skin reply
        /// is stored.
        /// </summary>
        [DispId(43)]
        public void Init(Nullable<byte> id, Nullable<byte> version, Nullable<byte> release, Nullable<byte> build, Nullable<uint> bg, Nullable<uint> fg)
        {
            this.id = id;
            this.version = version;
            this.release = release;
            this.build = build;
            this.bg = bg;
            this.fg = fg;
        }
        #endregion
    }

}
