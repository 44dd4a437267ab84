/*
 * Checks the open password of each device in one project document. The constructor parses the
 * mandatory leaf sub-node into a NodesIdentifier and attaches the sub-nodes to read next to every
 * value. Validate fetches each value with those extras and adds one error item, tied to the
 * entry's guid, for every password that Validator.CheckOpenPassword rejects. Repeated values are
 * not looked for here.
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

namespace CalraVia.SVM.Model.RulesImplementation.PlantRules
{
    internal sealed class PasswordOpenRule : PlantRule
    {
        #region Private Members 

        private const string _leafTag = "leaf";
        
        private readonly NodesIdentifier _xPath;

        #endregion

        #region Constructor

        internal PasswordOpenRule(XmlNode n)
            : base(n, RuleType.PasswordOpen)
        {
            try
            {
                XmlNode leaf = n.SelectSingleNode(_leafTag);
                if (leaf == null)
                    throw new BTException(string.Format("Subnode {0} mandatory for {1} rule", _leafTag, RuleType.PasswordOpen));
                _xPath = RuleParser.ParseNodeIdentifier(leaf);
                // Replaces any additional infos set by the parser. guid must stay in the list,
                // because Validate builds a Guid from it for every value.
                _xPath.AdditionalInfos = new List<AdditionalInfo>();
                _xPath.AdditionalInfos.Add(new AdditionalInfo(AdditionalInfoType.SubNode, "projectName"));
                _xPath.AdditionalInfos.Add(new AdditionalInfo(AdditionalInfoType.SubNode, "macAddress"));
                _xPath.AdditionalInfos.Add(new AdditionalInfo(AdditionalInfoType.SubNode, "deviceType"));
                _xPath.AdditionalInfos.Add(new AdditionalInfo(AdditionalInfoType.SubNode, "guid"));
                _xPath.AdditionalInfos.Add(new AdditionalInfo(AdditionalInfoType.SubNode, "passwordOpen"));
                _xPath.AdditionalInfos.Add(new AdditionalInfo(AdditionalInfoType.SubNode, "id"));
            }
            catch (Exception ex)
            {
                // A BTException is rethrown as is. Other failures are wrapped with the rule name
                // and keep the original as the inner exception.
                if (ex is BTException)
                    throw ex;
                else
                    throw new BTException(string.Format("Unable parsing {0} rule.", RuleType.PasswordOpen), ex);
            }
        }

        #endregion Constructor

        #region Rule Implementation

        internal override ProjectValidity Validate(XmlDocument doc, Hashtable htLeafDescription)
        {
            ProjectValidity projectValidity = new ProjectValidity();

            //recupero tutti i valori e le informazioni che mi servono
            List<XmlValueWithAdditionalInfos> valuesWithInfos = SVMUtility.RetrieveValuesWithAdditionalInfos(doc, _xPath);

            //eseguo il controllo di validità sulla password open
            foreach (XmlValueWithAdditionalInfos data in valuesWithInfos)
            {
                // Throws if the guid text is not a valid GUID, which ends validation of the whole
                // document.
                Guid guid = new Guid(data.GetAdditionalValue("guid"));
                string passwordOpen = data.GetValue();

                ValidityItem validityItem;
                // Only failed checks are reported; a valid password adds nothing. An empty result
                // therefore means every value passed.
                if (!CheckPasswordOpen(passwordOpen, out validityItem, GetMessagePlaceHolders(data)))
                {
                    //se il check non va a buon fine aggiungo l'errore al progetto e proseguo
                    validityItem.SetSingleGuid(guid);
                    projectValidity.Add(validityItem);
                }
            }

            return projectValidity;
        }

        /// <summary>
        /// Checks the password open.
        /// </summary>
        /// <param name="pwd">The PWD.</param>
        /// <param name="validityItem">The validity item.</param>
        /// <param name="args"></param>
        /// <returns></returns>
        private bool CheckPasswordOpen(string pwd, out ValidityItem validityItem, string[] args)
        {
            // Both paths assign validityItem: null on success and a filled item on failure. The
            // guid is left for Validate to set.
            bool retValue = true;

            if (!Validator.CheckOpenPassword(pwd))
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

        #endregion
    }
}
