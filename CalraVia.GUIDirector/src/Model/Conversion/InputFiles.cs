/*
 * Collects the input files of a conversion in the order added, duplicates kept; GetFiles returns
 * the live list.
 */
using System.Collections.Generic;

namespace CalraVia.GUIDirector.Model.Conversion
{
    internal class InputFiles
    {
        private readonly List<InputFile> _files = new List<InputFile>();

        internal List<InputFile> GetFiles
        {
            get { return _files; }
        }

        internal void AddInputFile(InputFile file)
        {
            _files.Add(file);
        }
    }
}
