using System.Collections.Generic;

namespace CalraVia.GUIDirector.Model.Conversion
{
    internal class ConversionControls
    {
        private readonly List<ConversionControl> _controls = new List<ConversionControl>();

        internal void AddConversionControl(ConversionControl control)
        {
            _controls.Add(control);
        }

        /// <summary>The controls of the input file of that id, and those that name no file.</summary>
        internal List<ConversionControl> GetConversionControlsById(string id)
        {
            return _controls.FindAll(c => c.Id == null || c.Id == id);
        }
    }
}
