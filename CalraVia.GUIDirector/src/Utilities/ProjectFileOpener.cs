/*
 * Finds which known project-file extension matches a file and runs format conversions on project
 * content. Detection tries each extension id registered for the file name. For each one it clears
 * the extract folder, unzips the file with that extension's password and runs the XPath checks
 * that the matching conversion defines on its input files; the first id that passes wins.
 * Conversion dispatches on the definition type: XML goes through ConversionsRunner with a rules
 * file, text goes through the Txt converter, and INI is reported as not converted. Each check or
 * conversion uses a random-named temporary subfolder that a finally block deletes.
 */
using System;
using System.Collections.Generic;
using System.Xml;

using CalraVia.Core.Exceptions;
using System.IO;
using CalraVia.Core.FileManagement;
using CalraVia.Core.Utils;
using CalraVia.Converters.XmlToXml;
using CalraVia.GUIMasterCommon;
using CalraVia.GUIDirector.Model;
using CalraVia.GUIDirector.Model.Conversion;
using CalraVia.Converters.Txt;
using System.Xml.Linq;
using CalraVia.GUIDirector.Protocol;

namespace CalraVia.GUIDirector.Utilities
{
    class ProjectFileOpener
    {
        /// <summary>
        /// Check extensions knowed
        /// </summary>
        /// <param name="fileName"></param>
        /// <param name="extractFolder"></param>
        public static bool CheckExtensions(string workingFolder, string fileName, ProjectFileExtensions projectFileExtensions, ProjectFileConversions projectFileConversions, string extractFolder, out string extId)
        {
            // extId stays null when no candidate matches or anything throws.
            extId = null;
            try
            {
                List<string> extensionIds = projectFileExtensions.GetExtensionIdsByFileName(fileName);

                bool extensionFound = false;
                // The order returned by GetExtensionIdsByFileName sets priority: if ids X and Y
                // would both pass, only X is reported.
                foreach (string extensionId in extensionIds)
                {
                    // Clearing first keeps files from an earlier candidate's extraction from
                    // satisfying the next candidate's checks.
                    BTUtil.ClearFolder(extractFolder);
                    bool result = CheckProjectFileContent(workingFolder, fileName,
                        projectFileExtensions.GetExtension(extensionId),
                        projectFileConversions.GetConversion(extensionId), extractFolder);
                    if (result)
                    {
                        extId = extensionId;
                        extensionFound = true;
                        break;
                    }
                }
                return extensionFound;
            }
            catch { return false; }
        }

        private static bool CheckProjectFileContent(string workingFolder, string fileName, ProjectFileExtension projectFileExtension, ProjectFileConversion projectFileConversion, string tmpFolder)
        {
            // Any exception from unzipping, such as one caused by the wrong password, counts as
            // "this extension does not match".
            if (!TryExtractPrjContent(fileName, projectFileExtension.Password, tmpFolder))
            {
                return false;
            }

            // Random().Next() is a non-negative int, so the subfolder gets a numeric name under
            // tmpFolder; it is deleted in the finally block.
            var tmpExtractFolder = Path.Combine(tmpFolder, new Random().Next().ToString());
            try
            {
                BTUtil.CreateFolder(tmpExtractFolder);
                string errorId;
                // The failing input file id is not needed here, only pass or fail.
                return RunChecks(workingFolder, projectFileConversion.CheckFile.InputFiles, projectFileConversion.CheckFile.ConversionControls, tmpFolder, tmpExtractFolder, out errorId);
            }
            catch
            {
                return false;
            }
            finally
            {
                BTUtil.SafeDeleteDirectory(tmpExtractFolder);
            }
            
        }

        /// <summary>
        /// Obsolete with error set to true, so any call to this overload fails to compile; the
        /// working-folder overload below adds an existence check for each input file.
        /// </summary>
        [Obsolete("", true)]
        internal static bool RunChecks(InputFiles inputFiles, ConversionControls conversionControls, string inputFilesFolder, string tmpFolder, out string errorId)
        {
            errorId = null;

            foreach (var inputFile in inputFiles.GetFiles)
            {
                var controls = conversionControls.GetConversionControlsById(inputFile.Id);
                var inputFileName = inputFile.GetInputFileName(inputFilesFolder, tmpFolder);

                if (!RunChecksOnSingleFile(controls, inputFileName))
                {
                    errorId = inputFile.Id;
                    return false;
                }
            }
            return true;
        }

        internal static bool RunChecks(string workingFolder, InputFiles inputFiles, ConversionControls conversionControls, string inputFilesFolder, string tmpFolder, out string errorId)
        {
            errorId = null;

            foreach (var inputFile in inputFiles.GetFiles)
            {
                var controls = conversionControls.GetConversionControlsById(inputFile.Id);
                
                // A missing input file fails the whole check without setting errorId;
                // SetupWorkingFolder is called on it before returning.
                if (!inputFile.Exists(inputFilesFolder))
                {
                    inputFile.SetupWorkingFolder(workingFolder);
                    return false;
                }
                
                var inputFileName = inputFile.GetInputFileName(inputFilesFolder, tmpFolder);
                
                // Stops at the first file whose controls fail and reports its id; later files are
                // not checked.
                if (!RunChecksOnSingleFile(controls, inputFileName))
                {
                    errorId = inputFile.Id;
                    return false;
                }
            }
            return true;
        }

        internal static bool RunChecksOnSingleFile(IEnumerable<ConversionControl> controls, string inputFileName)
        {
            // No controls defined for a file means nothing to check, so it passes; an empty list
            // passes as well.
            if (controls == null) return true;

            
            foreach (var control in controls)
            {
                // Only XPathControl instances are evaluated; other control types are skipped and
                // cannot fail the check. The file is reloaded for each XPath control, and load
                // errors propagate to the caller.
                if (control is XPathControl)
                {
                    var xmlDoc = new XmlDocument();
                    xmlDoc.Load(inputFileName);
                    if (!(control as XPathControl).Check(xmlDoc))
                        return false;
                }
            }
            return true;
        }

        private static bool TryExtractPrjContent(string fileName, string password, string extractFolder)
        {
            try
            {
                // Unpacks every entry of the archive into extractFolder with the given password.
                BTUtil.UnzipAll(fileName, password, extractFolder);
                return true;
            }
            catch { return false; }
        }

        /// <summary>
        /// Only the Xml type is handled: it loads the input, applies the rules and returns true
        /// with the resulting XmlDocument in outputFile. Other types return false and leave
        /// outputFile null. Load or conversion exceptions propagate.
        /// </summary>
        internal static bool ExecFileConversion(ConversionDefinitionType conversionDefinitionType, string rulesFileName, string inputFileName, out object outputFile)
        {
            outputFile = null;

            switch (conversionDefinitionType)
            {
                case ConversionDefinitionType.Xml:
                    XmlDocument inputXmlDocument = new XmlDocument();
                    inputXmlDocument.Load(inputFileName);
                    XmlDocument outputFileContent;
                    ConversionsRunner.ExecXmlConversion(rulesFileName, inputXmlDocument, out outputFileContent);
                    outputFile = outputFileContent;
                    return true;
                default:
                    return false;
            }
        }

        /// <summary>
        /// Takes the conversion type, input files and rules assembly from managedFile's conversion
        /// definition.
        /// </summary>
        internal static ConversionResult ExecFileConversion(ManageFile managedFile, string rulesFileName, string tmpExtractFolder, string outputFileName)
        {
            return ExecFileConversion(managedFile.ConversionDefinition.ConversionType, rulesFileName, managedFile.InputFiles, tmpExtractFolder, outputFileName, managedFile.ConversionDefinition.RulesAssembly);
        }

        /// <summary>
        /// Returns ConvertedWithSuccess, Error or NotConverted; a type not listed in the switch
        /// leaves the result Undefined.
        /// </summary>
        internal static ConversionResult ExecFileConversion(ConversionDefinitionType conversionDefinitionType, string rulesFileName, InputFiles inputFiles, string folder, string outputFileName, string rulesAssembly)
        {
            string tmpFolder = Path.Combine(AppFolderManager.GetFolder(FolderTypes.Temp), new Random().Next().ToString());
            BTUtil.CreateFolder(tmpFolder);

            try
            {
                ConversionResult conversionResult = ConversionResult.Undefined;
                switch (conversionDefinitionType)
                {
                    case ConversionDefinitionType.Xml:
                        try
                        {
                            // XML conversion uses only the first input file; GetInputFileName is
                            // given both the source folder and the temporary folder.
                            InputFile inputFile = inputFiles.GetFirstFile();

                            XmlDocument inputXmlDocument = new XmlDocument();
                            inputXmlDocument.Load(inputFile.GetInputFileName(folder, tmpFolder));

                            XmlDocument outputFileContent;

                            ConversionsRunner.ExecXmlConversion(rulesFileName, inputXmlDocument, out outputFileContent);

                            outputFileContent.Save(outputFileName);

                            // Any failure to load, convert or save yields Error rather than an
                            // exception; the Txt branch has no such catch.
                            return ConversionResult.ConvertedWithSuccess;
                        }
                        catch { return ConversionResult.Error; }
                    case ConversionDefinitionType.Ini:
                        conversionResult = ConversionResult.NotConverted;
                        break;
                    case ConversionDefinitionType.Txt:
                        return ExecTxtConversion(rulesFileName, inputFiles, outputFileName, folder, tmpFolder);
                }
                // Reached for Ini (NotConverted) and for any unlisted type (Undefined).
                return conversionResult;
            }
            finally
            {
                // Runs after the early returns inside the switch as well, so the temporary folder
                // is always removed.
                BTUtil.SafeDeleteDirectory(tmpFolder);
            }
            
        }

        internal static ConversionResult ExecFileConversion(ConversionDefinitionType conversionDefinitionType, string rulesFileName, InputFiles inputFiles, string folder, string outputFileName)
        {
            // Same steps as the overload with rulesAssembly.
            string tmpFolder = Path.Combine(AppFolderManager.GetFolder(FolderTypes.Temp), new Random().Next().ToString());
            BTUtil.CreateFolder(tmpFolder);

            try
            {
                ConversionResult conversionResult = ConversionResult.Undefined;
                switch (conversionDefinitionType)
                {
                    case ConversionDefinitionType.Xml:
                        try
                        {
                            InputFile inputFile = inputFiles.GetFirstFile();

                            XmlDocument inputXmlDocument = new XmlDocument();
                            inputXmlDocument.Load(inputFile.GetInputFileName(folder, tmpFolder));

                            XmlDocument outputFileContent;

                            ConversionsRunner.ExecXmlConversion(rulesFileName, inputXmlDocument, out outputFileContent);

                            outputFileContent.Save(outputFileName);

                            return ConversionResult.ConvertedWithSuccess;
                        }
                        catch { return ConversionResult.Error; }
                    case ConversionDefinitionType.Ini:
                        conversionResult = ConversionResult.NotConverted;
                        break;
                    case ConversionDefinitionType.Txt:
                        return ExecTxtConversion(rulesFileName, inputFiles, outputFileName, folder, tmpFolder);
                }
                return conversionResult;
            }
            finally
            {
                BTUtil.SafeDeleteDirectory(tmpFolder);
            }

        }

        /// <summary>
        /// The number of input files sets the direction. Two files (master then offset) run text to
        /// XML, one file runs XML to text, and any other count returns NotConverted. The
        /// converter's result string must equal "noerror" ignoring case; null or any other text
        /// gives Error.
        /// </summary>
        private static ConversionResult ExecTxtConversion(string rulesFileName, InputFiles inputFiles, string outputPath, string folder, string tmpFolder)
        {
            // The casts choose which constructor overload receives the two nulls.
            CalraVia.Converters.Txt.Converter converter = new CalraVia.Converters.Txt.Converter((XDocument)null, (string)null);
            string errorType;

            if (inputFiles.GetNumberOfFiles == 2)
            {
                var inputFileMaster = inputFiles.GetFiles[0];
                var inputFileOffset = inputFiles.GetFiles[1];

                errorType = converter.ExecTxt2XmlConversion(rulesFileName, inputFileMaster.GetInputFileName(folder, tmpFolder), inputFileOffset.GetInputFileName(folder, tmpFolder), outputPath);
            }
            else if (inputFiles.GetNumberOfFiles == 1)
            {
                var inputFileMaster = inputFiles.GetFiles[0];

                errorType = converter.ExecXml2TxtConversion(rulesFileName, inputFileMaster.GetInputFileName(folder, tmpFolder), outputPath);
            }
            else
            {
                return ConversionResult.NotConverted;
            }

            if (errorType == null) return ConversionResult.Error;
            // ToLower makes the comparison case-insensitive, so "NoError" and "NOERROR" both count
            // as success.
            if (!errorType.ToLower().Equals("noerror"))
            {
                return ConversionResult.Error;
            }
            return ConversionResult.ConvertedWithSuccess;
        }
    }
}
