/*
 * Converts a Modbus device description into ParametersTree objects and builds from them the SDC
 * XML that describes the device's screen. ConvertModbusDataToParametersTree is called once per
 * direction, readable or writeable. ParametersTreeToGMData turns the two trees and the curve flags
 * into steps, components and items. For each non-empty tree it attaches a generated parameters
 * configuration file, under the file name its step's item refers to.
 */
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using Calravia.ModBusLibrary;
using CalraVia.Core.ParametersManagement;
using CalraVia.Core.Resources;
using CalraVia.Core.SDCCore;

namespace CalraVia.Converters.ModBus
{
    /// <summary>
    /// Turns the data of a Modbus device into a parameters tree, and the trees into the SDC screen of the device.
    /// </summary>
    public static class Converter
    {
        /// <summary>Ids of the steps of the screen, which the graphic configuration of the behaviour names.</summary>
        public const int MainStepId = 1, ConfigStepId = 2, CurveITStepId = 3, CurveIGStepId = 4, CurveIDNStepId = 5;

        /// <summary>
        /// One category a function of the device, one parameter a parameter of its readable or writeable
        /// items; a parameter's id is "PN" + "R|item|parameter|group|function|complexity" (W for writeable).
        /// </summary>
        public static ParametersTree ConvertModbusDataToParametersTree(cDeviceData data, ConvertionParameterTypes type, BTResourceManager rm)
        {
            // The conversion type only picks which item list of each function is read and the R or
            // W letter in the ids.
            bool writeable = type == ConvertionParameterTypes.WritableParameters;
            ParametersTree tree = new ParametersTree();
            foreach (cFunctionality function in data.Functionality)
            {
                // E.g. a function in group 2 at position 5 gives the category id CT|2|5.
                Category category = new Category { Id = "CT|" + function.Group + "|" + function.FunctionInsideGroup, Description = Text(rm, function.Name) };
                // With item 10, parameter 3, group 2, function 5 and complexity 1, a readable
                // parameter gets the id PNR|10|3|2|5|1. Value and OriginalValue start equal.
                foreach (cMonitored_Item_RW item in writeable ? function.Monitored_Item_Writeable : function.Monitored_Item_Readable)
                    foreach (cParameter_RW parameter in item.Parameters)
                        category.Parameters.Add(new Parameter
                        {
                            Id = string.Format("PN{0}|{1}|{2}|{3}|{4}|{5}", writeable ? "W" : "R", item.ID, parameter.ID, function.Group, function.FunctionInsideGroup, parameter.Complexity),
                            Description = Text(rm, parameter.Name),
                            Value = parameter.Value,
                            OriginalValue = parameter.Value
                        });
                // A function that yields no parameters produces no category.
                if (category.Parameters.Count > 0)
                    tree.Categories.Add(category);
            }
            return tree;
        }

        private static string Text(BTResourceManager rm, string name)
        {
            // Falls back to the raw name when there is no resource manager or when it returns null
            // for the name.
            return (rm == null ? null : rm.GetString(name)) ?? name;
        }

        /// <summary>
        /// The SDC XML of the device's screen: a step of readable parameters, one of writeable parameters
        /// (the parameter components of the SDC, with their configuration files) and a step for each curve that
        /// the device gives.
        /// </summary>
        public static GUIMasterData ParametersTreeToGMData(ParametersTree readable, ParametersTree writeable, CurvesPresence curves, string language)
        {
            XmlDocument document = new XmlDocument();
            XmlElement sdc = Append(document, "sdc");
            XmlElement components = Append(sdc, "components");
            XmlElement items = Append(Append(sdc, "items"), "modbus");
            XmlElement steps = Append(sdc, "steps", "mode", "tab");
            // Each entry holds the step id, the component name, the step's name key and one
            // attribute name/value pair for the step's item. Only steps with data, or with a
            // present curve, are listed.
            var stepList = new List<object[]>();
            if (readable != null && !readable.IsEmpty())
                stepList.Add(new object[] { MainStepId, "GalviVex", "steps.modbus.main", new[] { "xmlfilename", "modbusReadable.xml" } });
            if (writeable != null && !writeable.IsEmpty())
                stepList.Add(new object[] { ConfigStepId, "BTWriteableParametersManager", "steps.modbus.config", new[] { "xmlfilename", "modbusWriteable.xml" } });
            if (curves != null && curves.IT)
                stepList.Add(new object[] { CurveITStepId, "CurveRenderer", "steps.modbus.curveIT", new[] { "type", "it" } });
            if (curves != null && curves.IG)
                stepList.Add(new object[] { CurveIGStepId, "CurveRenderer", "steps.modbus.curveIG", new[] { "type", "ig" } });
            if (curves != null && curves.IDN)
                stepList.Add(new object[] { CurveIDNStepId, "CurveRenderer", "steps.modbus.curveIDN", new[] { "type", "idn" } });
            // Maps each component name to its assembly file and type name. Every name used in
            // stepList has an entry here.
            var assemblies = new Dictionary<string, string[]>
            {
                { "GalviVex", new[] { "CalraVia.GalviVex.dll", "CalraVia.GalviVex.GalviVexManager" } },
                { "BTWriteableParametersManager", new[] { "CalraVia.GalviVex.dll", "CalraVia.GalviVex.BTWriteableParametersManagerManager" } },
                { "CurveRenderer", new[] { "CalraVia.GUI.CurveRenderer.dll", "CalraVia.GUI.CurveRenderer.CurveRenderingManager" } }
            };
            // Distinct declares a component once even when several steps use it, as the three
            // curve steps share CurveRenderer.
            foreach (string name in stepList.Select(s => (string)s[1]).Distinct())
            {
                XmlElement component = Append(components, "component", "name", name);
                Append(component, "path").InnerText = assemblies[name][0];
                Append(component, "namespace").InnerText = assemblies[name][1];
            }
            foreach (object[] s in stepList)
            {
                string[] attribute = (string[])s[3];
                // The item element under items/modbus is named after the component and carries the
                // step id and attribute, e.g. a CurveRenderer element with id 3 and type it. The
                // step refers to it by the same id in its single full-width column.
                Append(items, (string)s[1], "id", s[0].ToString()).SetAttribute(attribute[0], attribute[1]);
                XmlElement step = Append(steps, "step", "id", s[0].ToString());
                step.SetAttribute("name", (string)s[2]);
                step.SetAttribute("visible", "true");
                Append(Append(step, "layout"), "column", "id", "0").SetAttribute("width", "100%");
                Append(step, "item", "id", s[0].ToString()).SetAttribute("column", "0");
            }
            GUIMasterData data = new GUIMasterData(document);
            // The file names match the xmlfilename attributes of steps 1 and 2. E.g. with a
            // non-empty readable tree, an empty writeable tree and only the IT curve, the screen
            // has steps 1 and 3, and only modbusReadable.xml is attached.
            if (readable != null && !readable.IsEmpty())
                data.ComponentFiles["modbusReadable.xml"] = ParametersConfiguration(readable, true);
            if (writeable != null && !writeable.IsEmpty())
                data.ComponentFiles["modbusWriteable.xml"] = ParametersConfiguration(writeable, false);
            return data;
        }

        /// <summary>
        /// The configuration of a parameters component (flat form: categories and parameters), a parameter a
        /// parameter of the tree under its id, typed by its value; a yes/no value is a list of 0 and 1.
        /// </summary>
        private static XmlDocument ParametersConfiguration(ParametersTree tree, bool readOnly)
        {
            XmlDocument document = new XmlDocument();
            XmlElement root = Append(document, "parameters_conf", "updatable", "true");
            root.SetAttribute("filterable", "true");
            root.SetAttribute("localize", "false");
            XmlElement categories = Append(root, "categories");
            XmlElement parameters = Append(root, "parameters", "dataSource", "/modbus");
            foreach (Category category in tree.Categories)
            {
                Append(categories, "category", "id", category.Id).SetAttribute("tag", category.Description);
                foreach (Parameter parameter in category.Parameters)
                {
                    XmlElement element = Append(parameters, "parameter", "id", parameter.Id);
                    element.SetAttribute("idCat", category.Id);
                    element.SetAttribute("tag", parameter.Description);
                    // Readable trees are written read-only, writeable ones editable.
                    element.SetAttribute("readOnly", readOnly ? "true" : "false");
                    // The type follows the original value when there is one. bool gives list, int
                    // or long give int, float or double give float, and anything else, null
                    // included, gives string.
                    object value = parameter.OriginalValue ?? parameter.Value;
                    element.SetAttribute("type", value is bool ? "list" : value is int || value is long ? "int" : value is float || value is double ? "float" : "string");
                    if (value is bool)
                    {
                        XmlElement list = Append(element, "list");
                        Append(list, "list-item", "text", "0").SetAttribute("value", "0");
                        Append(list, "list-item", "text", "1").SetAttribute("value", "1");
                    }
                }
            }
            return document;
        }

        private static XmlElement Append(XmlNode parent, string name, string attribute = null, string value = null)
        {
            // A document has no OwnerDocument, so it creates the element itself when it is the
            // parent; the attribute is set only when a name is given.
            XmlElement element = (parent as XmlDocument ?? parent.OwnerDocument).CreateElement(name);
            if (attribute != null)
                element.SetAttribute(attribute, value);
            parent.AppendChild(element);
            return element;
        }
    }
}
