/*
 * Shows or hides the steps of an SDC XML by writing a visible attribute on the step element, which
 * changes the held document in place.
 */
using System.Xml;

namespace CalraVia.Core.SDCCore
{
    /// <summary>The steps of an SDC XML, whose visibility it sets.</summary>
    public partial class SDCMainConfiguration
    {
        private readonly XmlDocument _document;

        public SDCMainConfiguration(XmlDocument document)
        {
            _document = document;
        }

        public void SetStepVisibilityByStepId(int stepId, bool visible)
        {
            // An id that matches no step leaves the document unchanged.
            XmlElement step = _document.SelectSingleNode("/sdc/steps/step[@id='" + stepId + "']") as XmlElement;
            if (step != null)
                step.SetAttribute("visible", visible ? "true" : "false");
        }
    }
}
