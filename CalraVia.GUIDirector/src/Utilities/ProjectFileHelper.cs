/*
 * Reads the project XML out of a password-protected project archive and tells whether that project
 * belongs to a given device type. Reading works in a fresh temporary folder. It unzips the
 * archive, unpacks the project extra sub-archive (.xtz), checks that every mandatory extra is
 * present and then loads project.xml. If only conf.xml exists, it runs a conversion and loads a
 * project.xml copied from the conf.xml path. The temporary folder is deleted in every case. Any
 * failure while reading, including a missing mandatory extra, becomes a false result rather than
 * an exception.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Xml;

using CalraVia.Core.Exceptions;
using System.IO;
using CalraVia.Core.FileManagement;
using CalraVia.Converters.XmlToXml;
using CalraVia.GUIMasterCommon;
using CalraVia.Core.Utils;
using CalraVia.GUIDirector.DataFlow;

using CalraVia.GUIDirector.Localization;

namespace CalraVia.GUIDirector.Utilities
{
    internal static class ProjectFileHelper
    {
        /// <summary>
        /// Returns false when the archive cannot be read at all; otherwise it compares the device
        /// type stored in the project with the expected one.
        /// </summary>
        internal static bool IsPrjFileRelatedToDevice(string prjFileName, DeviceAttributes deviceAttributes)
        {
            XmlDocument projectXml;
            if (!GetProjectXmlFromPrj(prjFileName, deviceAttributes, out projectXml))
            {
                return false;
            }
            return IsPrjFileRelatedToDevice(projectXml, deviceAttributes);
        }

        /// <summary>
        /// Non-throwing form: a mismatch only yields false.
        /// </summary>
        internal static bool IsPrjFileRelatedToDevice(XmlDocument projectXml, DeviceAttributes deviceAttributes)
        {
            return IsPrjFileRelatedToDevice(projectXml, deviceAttributes, false);
        }
        internal static bool IsPrjFileRelatedToDevice(XmlDocument projectXml, DeviceAttributes deviceAttributes, bool throwException)
        {
            string deviceType;
            // The value at DeviceTypePath must be found and equal DeviceTypeValue with a
            // case-sensitive Equals; a missing value counts as a mismatch too.
            bool isWithoutOverrideValue = CalraVia.GUIDirector.DataFlow.ProjectXmlManager.GetValueFromProject(deviceAttributes.DeviceTypePath, projectXml, out deviceType)
                           && deviceType.Equals(deviceAttributes.DeviceTypeValue);
            // With throwException set, a mismatch raises a BTException whose localized message
            // names the expected device type.
            if (throwException && !isWithoutOverrideValue)
                throw new BTException(String.Format(Localize.GetString("err.UnableLoadConfXml.projectOfOtherDevice"), deviceAttributes.DeviceTypeValue));

            return isWithoutOverrideValue;
        }

        /// <summary>
        /// Returns true with projectXml loaded, or false with projectXml null. If neither
        /// project.xml nor conf.xml is found, it still returns true, with projectXml a new, empty
        /// XmlDocument.
        /// </summary>
        private static bool GetProjectXmlFromPrj(string prjFileName, DeviceAttributes deviceAttributes, out XmlDocument projectXml)
        {
            string tmpFolder = AppFolderManager.CreateMyTempFolderName();
            try
            {
                BTUtil.CreateFolder(tmpFolder);
                // The outer archive is opened with the project password; the extras inside use
                // ExtraPassword.
                BTUtil.UnzipAll(prjFileName, AppAttributes.ProjectPassword, tmpFolder);

                // Estraggo la subzip che contiene tutti i files relativi al progetto
                string projectExtraFileName = Path.Combine(tmpFolder, string.Format("{0}.xtz", deviceAttributes.ExtrasDefinition.ProjectDefinition.ProjectXmlDir));

                BTFileInfo projectExtraInfo = new BTFileInfo(projectExtraFileName, AppAttributes.ExtraPassword);
                projectExtraInfo.CreateExtraXMLFileInfo();
                ExtraFileManager.GetExtraContent(projectExtraInfo, tmpFolder, AppAttributes.ExtraPassword, true);

                // carico il project.xml
                projectXml = new XmlDocument();
                string projectXmlFileName = Path.Combine(tmpFolder, "project.xml");
                string confXmlFileName = Path.Combine(tmpFolder, "conf.xml");

                // se c'è il project.xml...
                if (File.Exists(projectXmlFileName))
                {
                    // Throws BTException when a mandatory extra is missing; the catch below turns
                    // that into a false result.
                    CheckMandatoryExtras(tmpFolder, prjFileName, deviceAttributes);
                    string projectXmlTmpFolder = Path.Combine(tmpFolder, "prjXmlFolder");
                    BTUtil.CreateFolder(projectXmlTmpFolder);
                    // project.xml is loaded from a second extraction of the project extra into its
                    // own subfolder, not from the copy found in tmpFolder.
                    ExtractExtraToFolder(tmpFolder, projectXmlTmpFolder, deviceAttributes.ExtrasDefinition.ProjectDefinition.ProjectXmlDir);
                    projectXml.Load(Path.Combine(projectXmlTmpFolder, "project.xml"));
                }
                else if (File.Exists(confXmlFileName)) //generate project.xml from conf.xml
                {
                    // The conversion rules file is named by the device attributes and read from
                    // the application data folder.
                    String conversionsFile = Path.Combine(AppFolderManager.AppDataFolder, deviceAttributes.Conf2PrjFileName);
                    Converter converter = new Converter();
                    converter.Init(confXmlFileName, Path.Combine(tmpFolder, "conversion"), conversionsFile, null);
                    converter.Convert();
                    List<BTFileInfo> outputFileInfos = new List<BTFileInfo> { new BTFileInfo { FullPath = confXmlFileName } };
                    string projectXmlFilePath = Path.Combine(tmpFolder, "project.xml");
                    File.Copy(outputFileInfos[0].FullPath, projectXmlFilePath);
                    File.Delete(outputFileInfos[0].FullPath);
                    projectXml.Load(projectXmlFilePath);
                }
                return true;
            }
            catch
            {
                // Exceptions from unzipping, the mandatory check, the conversion or XML parsing
                // all end here.
                projectXml = null;
                return false;
            }
            finally
            {
                // Runs after both return paths, so nothing extracted stays on disk; only the
                // in-memory XmlDocument survives.
                BTUtil.SafeDeleteDirectory(tmpFolder);
            }

        }

        /// <summary>
        /// Marks a mandatory directory as found when some file in folder with extension
        /// AppAttributes.Extension declares that Dir in its extra XML info, then throws if any
        /// stays unmarked. Example: mandatory dirs A and B, and only A's extra is present: B stays
        /// false, and the exception names "B." followed by the extension.
        /// </summary>
        internal static void CheckMandatoryExtras(string folder, string prjFileName, DeviceAttributes deviceAttributes)
        {
            // verifica la presenza di tutti i materiali obbligatori
            List<string> mandatoryDirs = deviceAttributes.ExtrasDefinition.GetProjectMandatoryDirs();

            Hashtable htMandatoryDirs = new Hashtable();
            // Hashtable.Add throws ArgumentException if the mandatory list holds the same
            // directory twice.
            mandatoryDirs.ForEach(dir => htMandatoryDirs.Add(dir, false));

            DirectoryInfo di = new DirectoryInfo(folder);
            FileInfo[] allFiles = di.GetFiles("*." + AppAttributes.Extension);

            foreach (FileInfo file in allFiles)
            {
                BTFileInfo fi = new BTFileInfo(file.FullName, CalraVia.GUIMasterCommon.AppAttributes.ExtraPassword);
                fi.CreateExtraXMLFileInfo();

                // Extras whose directory is not mandatory are ignored.
                if (htMandatoryDirs.ContainsKey(fi.ExtraXmlInfo.Dir))
                {
                    htMandatoryDirs[fi.ExtraXmlInfo.Dir] = true;
                }
            }

            if (!htMandatoryDirs.ContainsValue(false))
                return;

            // se manca ANCHE UN MATERIALE obbligatorio
            {
                string missingDir = string.Empty;
                // If several are missing, each pass overwrites missingDir, so the message names
                // only the last one that Hashtable enumeration yields, and that order is not
                // defined.
                foreach (string sKey in htMandatoryDirs.Keys)
                {
                    bool bValue = (bool)htMandatoryDirs[sKey];
                    if (bValue == false)
                    {
                        missingDir = (string.Format("{0}.{1}", sKey, AppAttributes.Extension));
                    }
                }

                throw new BTException(Localize.GetString("err.MandatoryExtraNotPresent", prjFileName, missingDir));
            }
        }

        internal static bool IsProjectXml(string fileName)
        {
            // Case-sensitive suffix test, so any name ending in project.xml (for example
            // myproject.xml) matches; null or empty gives false.
            return !string.IsNullOrEmpty(fileName) && fileName.EndsWith("project.xml");
        }

        internal static void ExtractExtraToFolder(string sourceFolder, string destinationFolder, string extraDir)
        {
            // The extra is looked up as "<extraDir>.<extension>" in sourceFolder, read with
            // ExtraPassword, and its content unpacked into destinationFolder.
            string projectExtraFilename = string.Format("{0}.{1}", extraDir, AppAttributes.Extension);

            string projectExtraFileName = Path.Combine(sourceFolder, projectExtraFilename);

            BTFileInfo projectExtraInfo = new BTFileInfo(projectExtraFileName, AppAttributes.ExtraPassword);
            projectExtraInfo.CreateExtraXMLFileInfo();
            ExtraFileManager.GetExtraContent(projectExtraInfo, destinationFolder, AppAttributes.ExtraPassword);
        }
    }
}
