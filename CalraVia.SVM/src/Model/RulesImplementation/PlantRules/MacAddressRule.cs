/*
 * Validates device MAC addresses inside one project document. The constructor takes the rule's
 * mandatory leaf sub-node, parses it into a NodesIdentifier and attaches a fixed list of sub-nodes
 * to read next to each value. Validate reads every value with those extra sub-nodes and reports
 * each address that fails Validator.CheckMacAddress. It also groups the valid addresses by their
 * text, so any address shared by two or more entries produces one error per entry. Each reported
 * item carries the entry's guid, and its data source and leaf come from the parsed identifier.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Xml;
using CalraVia.Core.Exceptions;
using CalraVia.Core.Validation;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.SVM.Parser;
using CalraVia.SVM.Utility;
using CalraVia.SVM.Localization;

namespace CalraVia.SVM.Model.RulesImplementation.PlantRules
{
    internal sealed class MacAddressRule : PlantRule
    {
        #region Members
        private const string _leafTag = "leaf";

        /// <summary>
        /// Identifier parsed from the leaf sub-node. It is the source of the values checked and of
        /// the leaf information put on every error item.
        /// </summary>
        private readonly NodesIdentifier _xPath;

        #endregion

        #region Constructor

        internal MacAddressRule(XmlNode n)
            : base(n, RuleType.MacAddress)
        {
            try
            {
                XmlNode leaf = n.SelectSingleNode(_leafTag);
                if (leaf == null)
                    throw new BTException(string.Format("Subnode {0} mandatory for {1} rule", _leafTag, RuleType.MacAddress));
                _xPath = RuleParser.ParseNodeIdentifier(leaf);
                // The new list replaces any additional infos the parser produced, so only these
                // six sub-nodes are read for each value. The guid entry must stay, because
                // Validate builds a Guid from it.
                _xPath.AdditionalInfos = new List<AdditionalInfo>();
                _xPath.AdditionalInfos.Add(new AdditionalInfo(AdditionalInfoType.SubNode, "macAddress"));
                _xPath.AdditionalInfos.Add(new AdditionalInfo(AdditionalInfoType.SubNode, "projectName"));
                _xPath.AdditionalInfos.Add(new AdditionalInfo(AdditionalInfoType.SubNode, "passwordOpen"));
                _xPath.AdditionalInfos.Add(new AdditionalInfo(AdditionalInfoType.SubNode, "deviceType"));
                _xPath.AdditionalInfos.Add(new AdditionalInfo(AdditionalInfoType.SubNode, "guid"));
                _xPath.AdditionalInfos.Add(new AdditionalInfo(AdditionalInfoType.SubNode, "id"));
            }
            catch (Exception ex)
            {
                // A BTException passes through unchanged. Any other failure, such as a parser
                // error, is wrapped with the rule name and kept as the inner exception.
                if (ex is BTException)
                    throw ex;
                else
                    throw new BTException(string.Format("Unable parsing {0} rule.", RuleType.MacAddress), ex);
            }
        }

        #endregion

        #region Rule Implementation

        internal override ProjectValidity Validate(XmlDocument doc, Hashtable htLeafDescription)
        {
            ProjectValidity projectValidity = new ProjectValidity();
            string mainXPath = _xPath.GetLeafXPath();

            XmlNodeList nodes = doc.SelectNodes(mainXPath);
            if (nodes == null)
                return projectValidity;

            // Groups guids by the exact address text with the default string comparer. Addresses
            // that differ only in letter case or separator therefore count as different addresses.
            Dictionary<string, List<Guid>> macAddresses = new Dictionary<string, List<Guid>>();

            //recupero tutti i valori e le informazioni che mi servono
            List<XmlValueWithAdditionalInfos> valuesWithInfos = SVMUtility.RetrieveValuesWithAdditionalInfos(doc, _xPath);

            //recupero i mac address ed eseguo il controllo di validità
            foreach (XmlValueWithAdditionalInfos data in valuesWithInfos)
            {
                // new Guid throws if the guid sub-node text is not a GUID string, and that
                // exception leaves Validate without a result.
                Guid guid = new Guid(data.GetAdditionalValue("guid"));
                string macAddress = data.GetValue();

                ValidityItem validityItem;
                // Invalid addresses are reported here and kept out of the dictionary. A malformed
                // address repeated on two devices therefore gives two format errors and no
                // duplicate error.
                if (!CheckMacAddress(macAddress, out validityItem, GetMessagePlaceHolders(data)))
                {
                    //se il check non va a buon fine aggiungo l'errore al progetto e proseguo
                    validityItem.SetSingleGuid(guid);
                    projectValidity.Add(validityItem);
                }
                else
                {
                    //lo aggiungo alla lista dei mac address letti
                    if (macAddresses.ContainsKey(macAddress))
                        macAddresses[macAddress].Add(guid);
                    else
                        macAddresses.Add(macAddress, new List<Guid> { guid });
                }
            }

            //eseguo il check di ripetizione dei mac address
            foreach (KeyValuePair<string, List<Guid>> macAddress in macAddresses)
            {
                // An address is duplicated when two or more valid entries share it. For example,
                // address X on guids g1, g2 and g3 yields three items, one per guid, each naming X
                // in the localized message.
                if (macAddress.Value.Count >= 2)
                {
                    foreach (Guid guid in macAddress.Value)
                    {
                        string message = string.Format(Localize.GetString("SVM.Messages.DuplicatedMacAddress"), macAddress.Key);
                        ValidityItem validityItem = new ValidityItem()
                        {
                            Severity = this.GetSeverity(),
                            ItemValidityDescription = message,
                            DataSource = GetWrongLeafDataSource(this._xPath),
                            RelativeLeaf = GetWrongLeafLeaf(this._xPath),
                            Leaf = GetWrongLeaf(this._xPath)
                        };
                        validityItem.SetSingleGuid(guid);
                        projectValidity.Add(validityItem);
                    }

                }
            }

            return projectValidity;
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Returns true with a null item when the address passes. Otherwise it builds the error
        /// item with the rule severity and the message filled from args, and leaves the guid for
        /// the caller to set.
        /// </summary>
        private bool CheckMacAddress(string macAddress, out ValidityItem validityItem, string[] args)
        {
            bool retValue = true;

            if (!Validator.CheckMacAddress(macAddress))
            {
                validityItem = new ValidityItem()
                {
                    Severity = this.GetSeverity(),
                    ItemValidityDescription = this.GetErrorMessage(args),
                    DataSource = GetWrongLeafDataSource(this._xPath),
                    RelativeLeaf = GetWrongLeafLeaf(this._xPath),
                    Leaf = GetWrongLeaf(this._xPath)
                };

                retValue = false;
            }
            else
                validityItem = null;

            return retValue;
        }

        /// <summary>
        /// Joins the list with commas: ["a","b"] gives "a,b", and an empty list gives an empty
        /// string.
        /// </summary>
        private static string GetMacAddressesDescription(List<string> duplicatedMacAddresses)
        {
            string rValue = string.Empty;

            duplicatedMacAddresses.ForEach(address =>
            {
                rValue = !string.IsNullOrEmpty(rValue) ? string.Format("{0},{1}", rValue, address) : address;
            });

            return rValue;
        }
   
        #endregion
    }
}
