using System;
using System.Collections.Generic;

namespace CalraVia.GUIDirector.Managers
{
    /// <summary>The devices of the plant copied for a paste, by their guid.</summary>
    internal class DirectorClipboard
    {
        private static readonly DirectorClipboard _instance = new DirectorClipboard();
        private List<Guid> _guids = new List<Guid>();

        internal static DirectorClipboard GetInstance()
        {
            return _instance;
        }

        /// <summary>Keeps the selected devices; nothing is copied when none is selected.</summary>
        internal void SetCopyAndPasteGuids(List<Guid> guids, out bool isExecuted)
        {
            isExecuted = guids != null && guids.Count > 0;
            if (isExecuted)
                _guids = new List<Guid>(guids);
        }

        internal List<Guid> GetCopyAndPasteGuids()
        {
            return new List<Guid>(_guids);
        }

        internal bool IsPasteEnabled()
        {
            return _guids.Count > 0;
        }
    }
}
