namespace CalraVia.Core.Misc
{
    public partial class IDGenerator
    {
        /// <summary>A new id made from baseId ("baseId_1", "baseId_2", …), unused so far.</summary>
        public string GetNextId(string baseId)
        {
            string id;
            int n = 1;
            do
                id = baseId + "_" + n++;
            while (_usedIds.Contains(id));
            _usedIds.Add(id);
            return id;
        }
    }
}
