/*
 * Turns a catalogue item record from the data layer into a read-only object. The constructor
 * copies the record's fields into get-only properties. It also turns each parameter set the record
 * returns into a Parameters object, one per firmware version and release.
 */
using System.Collections.Generic;
using System.Linq;
using CyneVex;

namespace CalraVia.PlantDatabaseManager
{
    /// <summary>An item of the catalogue with its parameters for each firmware.</summary>
    public class Item
    {
        public Item(ItemMC item)
        {
            IdItem = item.id_item;
            Description = item.desc;
            Slots = item.slots;
            MultiItem = item.multi_item;
            Brand = item.brand_name;
            Line = item.line_name;
            ModObj = item.modobj;
            // ToList runs the projection at once, so GetParameters is called only here and the
            // list is fixed when the constructor returns.
            Parameters = item.GetParameters().Select(p => new Parameters(p)).ToList();
        }

        public int IdItem { get; }
        public string Description { get; }
        public int Slots { get; }
        public int MultiItem { get; }
        public string Brand { get; }
        public string Line { get; }
        public int ModObj { get; }
        public List<Parameters> Parameters { get; }
    }
}
