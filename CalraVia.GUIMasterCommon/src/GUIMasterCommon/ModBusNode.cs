/*
 * Describes one Modbus node by an id and a name that are fixed at construction, plus a visibility
 * flag that can change later.
 */
namespace CalraVia.GUIMasterCommon
{
    public class ModBusNode
    {
        #region Public Properties ...

        public string Name { get; private set; }
        public string ID { get; private set; }
        public bool IsVisible { get; set; }

        #endregion

        #region Constructor ...

        public ModBusNode(string id, string name, bool isVisible)
        {
            ID = id;
            Name = name;
            IsVisible = isVisible;
        }

        #endregion
    }
}
