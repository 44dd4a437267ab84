/*
 * Reads the check definitions under a rules node into a Checks collection. ParseChecks walks each
 * checks/check element. ParseSingleCheck builds a Check from the element's numeric id, its type
 * attribute and its leaf children, and ParseCheckType maps the type text. Malformed entries are
 * dropped silently rather than raising errors, and a null rules node yields an empty collection.
 */
using System;
using System.Xml;
using CalraVia.SVM.Model.Checks;

namespace CalraVia.SVM.Parser
{
    internal static class ChecksParser
    {
        private const string _checksXPath = "checks/check";

        private const string _idAttribute = "id";

        private const string _typeAttribute = "type";

        private const string _normalType = "normal";
        
        private const string _specificType = "specific";

        private const string _leafXPath = "leaf";

        public static Checks ParseChecks(XmlNode rulesNode)
        {
            Checks parsedChecks = new Checks();
            if (rulesNode == null)
            {
                return parsedChecks;
            }

            //get xml wrapped with checks node
            var checks = rulesNode.SelectNodes(_checksXPath);
            if (checks == null)
            {
                //if there aren't checks treated as not found
                return parsedChecks;
            }

            foreach (XmlNode check in checks)
            {
                var singleCheck = ParseSingleCheck(check);
                // Entries that failed to parse come back as null. A check that ExistsCheck already
                // reports present is skipped, so the first of two matching definitions is kept.
                if (singleCheck != null && !parsedChecks.ExistsCheck(singleCheck))
                {
                    parsedChecks.AddCheck(singleCheck);
                }
            }
            return parsedChecks;
        }

        private static Check ParseSingleCheck(XmlNode checkNode)
        {
            int id;
            // Both the id and type attributes are required, and id must parse as Int32, so id="x"
            // or a missing type drops the element.
            if (checkNode == null
                || checkNode.Attributes == null
                || checkNode.Attributes[_idAttribute] == null
                || checkNode.Attributes[_typeAttribute] == null
                || !Int32.TryParse(checkNode.Attributes[_idAttribute].Value, out id))
            {
                return null;
            }

            var checkType = ParseCheckType(checkNode.Attributes[_typeAttribute].Value);
            if (checkType == CheckType.Undefined)
            {
                return null;
            }

            var check = new Check(id, checkType);
           
            var leaves = checkNode.SelectNodes(_leafXPath);
            if (leaves != null)
            {
                foreach (XmlNode leaf in leaves)
                {
                    // Each leaf child's inner text is added in document order. A check with no
                    // leaf children is still returned.
                    check.AddLeaf(leaf.InnerText);
                }
            }
            return check;
        }

        private static CheckType ParseCheckType(string checkType)
        {
            if (String.IsNullOrEmpty(checkType))
            {
                return CheckType.Undefined;
            }
            // Matching ignores case, so Normal and SPECIFIC are accepted. Any other text gives
            // Undefined, which the caller treats as invalid.
            switch (checkType.ToLower())
            {
                case _normalType:
                    return CheckType.Normal;
                case _specificType:
                    return CheckType.Specific;
            }
            return CheckType.Undefined;
        }
    }
}
