using System;
using System.IO;
using System.Linq;
using System.Reflection;
using CalraVia.Core.Logging;
using CalraVia.Core.Resources;
using CalraVia.Protocol.ProtocolManager.BMManager.Common;

namespace CalraVia.Protocol.ProtocolManager.BMManager
{
    /// <summary>
    /// Finds the bootloader tool of a device by its id and asks it whether the device is in boot mode.
    /// The tool of id X is the class CalraVia.Protocol.ProtocolManager.Providers.X.BM.XBootloaderTool,
    /// in the assembly of the same namespace beside this one.
    /// </summary>
    public static class BootloadersManager
    {
        private const string ToolNamespaceFormat = "CalraVia.Protocol.ProtocolManager.Providers.{0}.BM";

        public static BootloaderTool GetBootloaderTool(string bootloaderToolId, Logger logger, BTResourceManager rm)
        {
            string ns = string.Format(ToolNamespaceFormat, bootloaderToolId);
            string typeName = string.Format("{0}.{1}BootloaderTool", ns, bootloaderToolId);
            Type type = AppDomain.CurrentDomain.GetAssemblies()
                .Select(a => a.GetType(typeName, false))
                .FirstOrDefault(t => t != null);
            if (type == null)
            {
                string dir = Path.GetDirectoryName(typeof(BootloadersManager).Assembly.Location);
                type = Assembly.LoadFrom(Path.Combine(dir, ns + ".dll")).GetType(typeName, true);
            }
            BootloaderTool tool = (BootloaderTool)Activator.CreateInstance(type);
            tool.Logger = logger;
            tool.ResManager = rm;
            return tool;
        }

        /// <summary>
        /// True if the device answers on its bootloader's USB ids. Tools that can't detect the boot mode answer false.
        /// </summary>
        public static bool IsInBootMode(string bootloaderToolId, string vid, string pid, string deviceGuid,
            string hexBaseAddress, int? lastAddress, Logger logger, BTResourceManager rm, int? comPortNum, bool throwOnError)
        {
            IBootModeDetectable tool = null;
            try
            {
                tool = GetBootloaderTool(bootloaderToolId, logger, rm) as IBootModeDetectable;
                if (tool == null)
                    return false;
                int rc = tool.Init(vid, pid, deviceGuid, comPortNum);
                if (logger != null)
                    logger.Log(string.Format("[BootloadersManager][IsInBootMode] {0} Vid {1} Pid {2}: {3}", bootloaderToolId, vid, pid, rc));
                return rc != tool.GetNotConnectedIntCode();
            }
            catch (Exception ex)
            {
                if (logger != null)
                    logger.LogException("[BootloadersManager][IsInBootMode]", ex);
                if (throwOnError)
                    throw;
                return false;
            }
            finally
            {
                if (tool != null)
                    tool.Close();
            }
        }
    }
}
