using System.Collections.Generic;

namespace CalraVia.Core.Misc
{
    /// <summary>
    /// Hands out numeric ids (as text) that are not in use: the ids already taken are
    /// registered with SetUsedId, and each id given is taken from then on.
    /// </summary>
    public partial class IDGenerator
    {
        readonly HashSet<string> _usedIds = new HashSet<string>();
        int _next = 1;

        public void ClearUsedIDs()
        {
            _usedIds.Clear();
            _next = 1;
        }

        public void SetUsedId(string id)
        {
            _usedIds.Add(id);
        }

        /// <summary>The lowest positive number not in use.</summary>
        public string GetNextId()
        {
            while (_usedIds.Contains(_next.ToString()))
                _next++;
            string id = _next.ToString();
            _usedIds.Add(id);
            return id;
        }
    }
}
