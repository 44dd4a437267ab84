/*
 * Collects DefaultExtraItem entries and filters them by their Dir value.
 */
using System.Collections.Generic;
using System.Linq;

namespace CalraVia.GUIDirector.Protocol.ProtocolManagers
{
    internal class DefaultExtrasDefinition
    {
        private readonly List<DefaultExtraItem> _extrasList = new List<DefaultExtraItem>();
 
        public void AddDefinition(DefaultExtraItem def)
        {
            _extrasList.Add(def);
        }

        public List<DefaultExtraItem> GetDefinitionByDir(string dir)
        {
            // Matches Dir ordinally and returns a new list, empty when nothing matches.
            // GetDefinitions instead returns the internal list itself, so changes made through it
            // affect later queries.
            return _extrasList.Where(i => i.Dir == dir).ToList();
        }

        public List<DefaultExtraItem> GetDefinitions()
        {
            return _extrasList;
        }
    }
}
