/*
 * Groups the files that make up one legacy project layout. It pairs a version node XPath (Leaf)
 * with the major version (VV) that identifies the layout. DeviceAttributes.GetPrjFileFormat uses
 * the single .prj entry to read and compare that version. Extra files carry a directory alongside
 * their name.
 */
using System.Collections.Generic;

namespace CalraVia.GUIDirector
{
    internal class OldProjectFormat
    {
        #region internal properties
        internal string Leaf { get; set; }
        internal int VV { get; set; }
        internal List<OldProjectFile> OldPrjFiles { get; set; }
        #endregion

        #region public methods
        internal OldProjectFormat(string leaf, int vv)
        {
            Leaf = leaf;
            VV = vv;
            OldPrjFiles = new List<OldProjectFile>();
        }

        internal void AddPrjFile(OldProjectFile oldPrjFile)
        {
            OldPrjFiles.Add(oldPrjFile);
        }

        /// <summary>
        /// Returns the first .prj entry in insertion order, or null if only extra files were added.
        /// </summary>
        internal OldProjectPrjFile GetPrjFile()
        {
            foreach (OldProjectFile oldPrjFile in OldPrjFiles)
            {
                if (oldPrjFile is OldProjectPrjFile)
                    return oldPrjFile as OldProjectPrjFile;
            }
            return null;
        }

        internal List<OldProjectExtraFile> GetExtraFiles()
        {
            // A fresh list each call, empty when no extra files are registered, so callers may
            // modify it freely.
            var extraFiles = new List<OldProjectExtraFile>();
            foreach (OldProjectFile oldPrjFile in OldPrjFiles)
            {
                if (oldPrjFile is OldProjectExtraFile)
                    extraFiles.Add(oldPrjFile as OldProjectExtraFile);
            }
            return extraFiles;
        }
        #endregion
    }

    internal abstract class OldProjectFile
    {
        #region internal properties
        internal string Name { get; set; }
        #endregion
    }

    internal class OldProjectPrjFile : OldProjectFile
    {
        #region internal methods
        internal OldProjectPrjFile(string name)
        {
            Name = name;
        }
        #endregion
    }

    internal class OldProjectExtraFile : OldProjectFile
    {
        #region internal properties
        internal string Dir { get; set; }
        #endregion

        #region internal methods
        internal OldProjectExtraFile(string name, string dir)
        {
            Name = name;
            Dir = dir;
        }
        #endregion
    }
}
