/*
 * Sets up the shared static context of one run from a multi-device description and the host's
 * settings, then builds and starts the provider that the providers XML names. InitCoreParameters
 * must run first: it writes the context that CreateProvider, the event handlers and Dispose later
 * read. It picks the resource language, computes per-run temporary folder paths, and picks the
 * current device and operation. It then loads the provider class from an assembly by reflection,
 * initializes it and subscribes to it. Provider GenericEvent calls reach the host unchanged
 * through NotifyToVC3, and OperationError progress is sent as an error log outside GUI mode.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Xml;
using CalraVia.Core.Exceptions;
using CalraVia.Core.Logging;
using CalraVia.Core.Resources;
using CalraVia.Protocol.ProtocolManager.Common;
using CalraVia.Protocol.ProtocolManager.Common.Model.DevInfos;
using CalraVia.Protocol.ProtocolManager.Common.Model.Providers;

namespace CalraVia.Protocol.ProtocolManager
{
    /// <summary>
    /// Base of the protocol manager: fills the context of a run, creates the provider named by the
    /// providers configuration and hands the provider's events on to the host.
    /// </summary>
    public class ProtocolManager : IDisposable
    {
        private const string LoggerName = "CalraVia.Protocol.ProtocolManager";
        private const string ResourcesName = "CalraVia.Protocol.ProtocolManager";
        private const string DefaultLanguage = "en";

        /// <summary>Events of the provider for the host: "ParametersUpdatedEvent" {Pars, ParameterTypes}, "ErrorDataCycle" {ErrorMessage}, ...</summary>
        public event ProviderEventHandler NotifyToVC3;

        /// <summary>
        /// The provider this instance is subscribed to, kept apart from the context so that
        /// unsubscribing targets the same object even after the context's provider has changed.
        /// </summary>
        private ProtocolProvider _hookedProvider;

        /// <summary>
        /// Fills the context for a run on the devices of <paramref name="mInfo"/> and creates its provider:
        /// the <c>component</c> of the providers configuration whose id is mInfo.ManagedProtocolProviderId,
        /// <c>&lt;component id="" name="Class"&gt;&lt;namespace&gt;Ns&lt;/namespace&gt;&lt;path&gt;Assembly.dll&lt;/path&gt;&lt;/component&gt;</c>,
        /// the path taken from this assembly's folder.
        /// </summary>
        public void InitCoreParameters(MultiDeviceInfo mInfo, string configurationFilesPath, string language, string timeZone,
            short logLevel, string logFolder, int noCheckMode, string brand)
        {
            // Background mode makes Provider_OperationProgress send OperationError messages
            // through the context unless the mode is later set to GUI.
            ProtocolManagerContext.RunMode = ProtocolManagerContext.RunningMode.Background;
            ProtocolManagerContext.MultiDevInfo = mInfo;
            ProtocolManagerContext.ConfigurationFilePath = configurationFilesPath;
            ProtocolManagerContext.Language = language;
            ProtocolManagerContext.TimeZone = timeZone;
            ProtocolManagerContext.LogLevel = (Logger.LogLevelEnum)logLevel;
            ProtocolManagerContext.LogFolder = logFolder;
            ProtocolManagerContext.NoCheckMode = noCheckMode;
            ProtocolManagerContext.Brand = brand;
            ProtocolManagerContext.MyLogger = new Logger(logFolder, LoggerName, logLevel);
            // Falls back to "en" when the assembly folder has no resource for the requested
            // language. For example, "it" is used only if
            // "CalraVia.Protocol.ProtocolManager.strings.it.resources" is found.
            string lang = LanguageManager.ContainsResource(ResourcesName + ".Resources",
                string.Format("{0}.strings.{1}.resources", ResourcesName, language), AssemblyFolder()) ? language : DefaultLanguage;
            ProtocolManagerContext.RM = LanguageManager.InitLanguage(ResourcesName + ".Resources",
                string.Format("{0}.strings.{1}", ResourcesName, lang), lang, AssemblyFolder());

            // Guid.NewGuid with the "N" format gives 32 hex digits without hyphens, so each call
            // gets its own folder under the temp path. Only the paths are computed here; no folder
            // is created.
            string tmp = Path.Combine(Path.GetTempPath(), LoggerName, Guid.NewGuid().ToString("N"));
            ProtocolManagerContext.ProjectTmpFolder = Path.Combine(tmp, "tmp");
            ProtocolManagerContext.ProjectTmpFrwFolder = Path.Combine(tmp, "frw");
            ProtocolManagerContext.ProjectResourcesFolder = Path.Combine(tmp, "res");

            // Takes the first device and the first operation over all devices in order; when no
            // device has an operation, a None operation is used.
            ProtocolManagerContext.CurrentDeviceInfo = mInfo.DeviceInfos.FirstOrDefault();
            ProtocolManagerContext.CurrentOperation = mInfo.DeviceInfos.SelectMany(d => d.Operations).FirstOrDefault()
                ?? new ProtocolOperationInfo(OperationType.None);

            // With a null ProvidersConfiguration, any provider left in the context by an earlier
            // call is kept. PROTOCOL_PROVIDER_NOT_SELECTED is thrown only when no provider exists
            // at all.
            if (mInfo.ProvidersConfiguration != null)
                ProtocolManagerContext.CurrentProtocolProvider = CreateProvider(mInfo);
            if (ProtocolManagerContext.CurrentProtocolProvider == null)
                throw new BTException((int)ProtocolManagerErrorCodes.PROTOCOL_PROVIDER_NOT_SELECTED, typeof(ProtocolManagerErrorCodes));
            // The device parameters are set before Init, so Init can already use them.
            ProtocolManagerContext.CurrentProtocolProvider.SetDeviceParams(ProtocolManagerContext.CurrentDeviceInfo);
            ProtocolManagerContext.CurrentProtocolProvider.Init();
            // Unhooking before hooking leaves exactly one subscription, on the current provider,
            // when InitCoreParameters is called again.
            UnassignEventHandlers();
            AssignEventHandlers();
        }

        private ProtocolProvider CreateProvider(MultiDeviceInfo mInfo)
        {
            // Components without an id attribute are skipped, and when several share the id, the
            // first one in document order wins.
            XmlNode comp = mInfo.ProvidersConfiguration.SelectNodes("component").Cast<XmlNode>()
                .FirstOrDefault(n => n.Attributes["id"] != null && n.Attributes["id"].Value == mInfo.ManagedProtocolProviderId);
            if (comp == null)
                throw new BTException((int)ProtocolManagerErrorCodes.PROTOCOL_PROVIDER_NOT_FOUND, new[] { mInfo.ManagedProtocolProviderId }, typeof(ProtocolManagerErrorCodes));
            // For example, namespace "Ns" and name "Class" give "Ns.Class"; the dll path is
            // resolved against this assembly's folder, not the working directory.
            string typeName = comp.SelectSingleNode("namespace").InnerText + "." + comp.Attributes["name"].Value;
            Assembly asm = Assembly.LoadFrom(Path.Combine(AssemblyFolder(), comp.SelectSingleNode("path").InnerText));
            // CreateInstance gives null for an unknown type, and "as" gives null for a type that
            // is not a ProtocolProvider. Both cases throw PROTOCOL_PROVIDER_NOT_FOUND with the
            // type name.
            ProtocolProvider provider = asm.CreateInstance(typeName) as ProtocolProvider;
            if (provider == null)
                throw new BTException((int)ProtocolManagerErrorCodes.PROTOCOL_PROVIDER_NOT_FOUND, new[] { typeName }, typeof(ProtocolManagerErrorCodes));

            // The old provider is unhooked and disposed only once the new one exists, so a failure
            // above leaves it in place and still subscribed.
            UnassignEventHandlers();
            if (ProtocolManagerContext.CurrentProtocolProvider != null)
                ProtocolManagerContext.CurrentProtocolProvider.Dispose();
            ProtocolManagerContext.MyLogger.Log("[ProtocolManager] provider " + typeName);
            return provider;
        }

        private static string AssemblyFolder()
        {
            return Path.GetDirectoryName(typeof(ProtocolManager).Assembly.Location);
        }

        protected void AssignEventHandlers()
        {
            _hookedProvider = ProtocolManagerContext.CurrentProtocolProvider;
            if (_hookedProvider == null)
                return;
            _hookedProvider.GenericEvent += Provider_GenericEvent;
            _hookedProvider.OperationProgress += Provider_OperationProgress;
        }

        protected void UnassignEventHandlers()
        {
            // Returns when nothing is hooked. Clearing the field makes repeated calls harmless.
            if (_hookedProvider == null)
                return;
            _hookedProvider.GenericEvent -= Provider_GenericEvent;
            _hookedProvider.OperationProgress -= Provider_OperationProgress;
            _hookedProvider = null;
        }

        private void Provider_GenericEvent(string id, Dictionary<string, object> pars)
        {
            // The delegate is copied to a local first, so a handler removed between the check and
            // the call cannot cause a null invocation.
            ProviderEventHandler handler = NotifyToVC3;
            if (handler != null)
                handler(id, pars);
        }

        /// <summary>Without the wizard, whose list shows them, a provider's errors go to the user through the context.</summary>
        private void Provider_OperationProgress(CoreProviderProgressNotificationType type, string msgCode, string[] msgArgs)
        {
            // Only OperationError is acted on. msgCode is sent with the key "gen.msg.attention" as
            // an ERR; in GUI mode nothing is sent here.
            if (type == CoreProviderProgressNotificationType.OperationError &&
                ProtocolManagerContext.RunMode != ProtocolManagerContext.RunningMode.GUI)
            {
                ProtocolManagerContext.SendErrorLog(msgCode, "gen.msg.attention", ProtocolManagerContext.ErrorType.ERR, false);
            }
        }

        public virtual void Dispose()
        {
            // Unhooking first stops events from arriving while the provider is disposed. Clearing
            // the context means a later InitCoreParameters without configuration throws instead of
            // reusing a disposed provider.
            UnassignEventHandlers();
            if (ProtocolManagerContext.CurrentProtocolProvider != null)
            {
                ProtocolManagerContext.CurrentProtocolProvider.Dispose();
                ProtocolManagerContext.CurrentProtocolProvider = null;
            }
        }
    }
}
