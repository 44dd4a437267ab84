/*
 * Converts a project archive of a foreign format into the working folder's usual layout.
 * TryConvertProjectFile tries each extension id that the file name matches, in turn. For each one
 * it unpacks the archive into the temporary folder with that extension's password and asks
 * IsConvertible whether the checked input files exist and pass their XPath controls. On the first
 * id that passes, it rebuilds the working folder from the managed files and the added extras, then
 * loads project.xml.
 */
using System.IO;
using System.Xml;
using CalraVia.Core.Utils;
using CalraVia.GUIDirector.Model;
using CalraVia.GUIDirector.Model.Conversion;
using CalraVia.GUIDirector.Protocol;

namespace CalraVia.GUIDirector.DataFlow
{
    /// <summary>
    /// Opening a project file of another format that the device accepts (appParams director/prjFileExtensions and
    /// prjFileConversions): its archive is opened with the extension's password, its input files checked, each managed
    /// file converted into the dir of the project that it names, and the added extras taken from the device's folder.
    /// </summary>
    internal partial class DeviceDataFlowHelper
    {
        private bool TryConvertProjectFile(string fileName, string tmpFolder)
        {
            ConversionManager conversions = _deviceAttributes.ConversionManager;
            // A device without conversion settings cannot open foreign files, so the caller's open
            // fails.
            if (conversions == null || conversions.ManagedExtension == null || conversions.ProjectFileConversions == null)
                return false;
            foreach (string extensionId in conversions.ManagedExtension.GetExtensionIdsByFileName(fileName))
            {
                ProjectFileConversion conversion = conversions.ProjectFileConversions.GetConversion(extensionId);
                // The temporary folder is emptied before each attempt so that files unpacked for
                // an earlier extension id don't affect this check.
                BTUtil.ClearFolder(tmpFolder);
                BTUtil.CreateFolder(tmpFolder);
                BTUtil.UnzipAll(fileName, conversions.ManagedExtension.GetExtension(extensionId).Password, tmpFolder);
                // The working folder is only cleared after a conversion passes its check, so a
                // rejected file leaves the current project's files in place.
                if (conversion == null || !IsConvertible(conversion.CheckFile, tmpFolder))
                    continue;
                BTUtil.ClearFolder(_workingFolder);
                BTUtil.CreateFolder(_workingFolder);
                foreach (ManageFile file in conversion.ManageFiles.GetFiles)
                {
                    // The output path is the working folder, then the file's dir (omitted when
                    // null), then its file name; its folder is created first.
                    string output = Path.Combine(Path.Combine(_workingFolder, file.OutputFile.Dir ?? string.Empty), file.OutputFile.FileName);
                    BTUtil.CreateFolder(Path.GetDirectoryName(output));
                    // Only the first input file of each managed file is read.
                    string input = Path.Combine(tmpFolder, file.InputFiles.GetFiles[0].FileName);
                    // Files without an XML conversion are copied unchanged, overwriting any file
                    // of the same name.
                    if (file.ConversionDefinition == null || file.ConversionDefinition.ConversionType != ConversionDefinitionType.Xml)
                    {
                        File.Copy(input, output, true);
                        continue;
                    }
                    var xml = new XmlDocument();
                    xml.Load(input);
                    XmlDocument converted;
                    // The rules file is resolved against the device's folder.
                    ConversionsRunner.ExecXmlConversion(Path.Combine(_deviceAttributes.DeviceFolder, file.ConversionDefinition.RulesFile), xml, out converted);
                    converted.Save(output);
                }
                // Added extras are copied from the device folder into their dirs of the working
                // folder; source folders that don't exist are skipped.
                if (conversion.AddFiles != null)
                    foreach (AddFile file in conversion.AddFiles.GetFiles)
                        if (Directory.Exists(Path.Combine(_deviceAttributes.DeviceFolder, file.SourceFolderPath)))
                            BTUtil.CopyFolder(Path.Combine(_deviceAttributes.DeviceFolder, file.SourceFolderPath), Path.Combine(_workingFolder, file.Dir));
                // The first extension id that passes decides the result: a missing project.xml
                // returns false without trying the later ids.
                return LoadProjectXml();
            }
            return false;
        }

        private static bool IsConvertible(CheckFile checkFile, string folder)
        {
            // Without a check file, every archive is accepted.
            if (checkFile == null)
                return true;
            foreach (InputFile input in checkFile.InputFiles.GetFiles)
            {
                string path = Path.Combine(folder, input.FileName);
                // A missing input file rejects this extension.
                if (!File.Exists(path))
                    return false;
                var xml = new XmlDocument();
                xml.Load(path);
                // Only XPath controls are evaluated; controls of any other kind pass.
                foreach (ConversionControl control in checkFile.ConversionControls.GetConversionControlsById(input.Id))
                    if (control is XPathControl && !((XPathControl)control).Check(xml))
                        return false;
            }
            return true;
        }
    }
}
