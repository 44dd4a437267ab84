using System.Collections;
using System.Linq;
using System.Xml.Linq;
using System.Xml.XPath;

namespace CalraVia.XmlChecker.Controls
{
    /// <summary>
    /// A condition given as an XPath expression: met when the expression is true, a non-zero
    /// number, a non-empty string or a non-empty node set (for example "//item[@id='3']" or
    /// "//mode = 'advanced'").
    /// </summary>
    public class XPathControl : BaseControl
    {
        public XPathControl(string xpath)
        {
            XPath = xpath;
        }

        public string XPath { get; private set; }

        public override bool Check(XDocument document)
        {
            object result = document.XPathEvaluate(XPath);
            if (result is bool)
                return (bool)result;
            if (result is double)
                return (double)result != 0;
            if (result is string)
                return ((string)result).Length > 0;
            return ((IEnumerable)result).Cast<object>().Any();
        }
    }
}
