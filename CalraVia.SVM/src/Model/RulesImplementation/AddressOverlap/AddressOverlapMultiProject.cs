using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.SVM.Utility;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using calravia.common.SVM.src.utility;


namespace CalraVia.SVM.Model.RulesImplementation.AddressOverlap
{
    internal sealed class AddressOverlapMultiProject : AddressOverlapRuleBase, IMultiProjectRule
    {
        #region Constructor

        internal AddressOverlapMultiProject(XmlNode node)
            : base(node, RuleType.AddressesOverlapMultiProject, string.Empty)
        {
        }

        #endregion

        #region IMultiProjectRule Implementation

        public ProjectValidity Validate(Dictionary<Guid, XmlDocument> documents, System.Collections.Hashtable htLeafDescription)
        {
            ProjectValidity projectValidity = new ProjectValidity();
            Dictionary<Guid, List<AddressOverlapInfo>> discoveredAddressList = new Dictionary<Guid, List<AddressOverlapInfo>>();

            //ricavo gli indirizzi presenti per tutti i progetti oggetto di check
            foreach (KeyValuePair<Guid, XmlDocument> xmlDocument in documents)
            {
                List<AddressOverlapInfo> currentValues = new List<AddressOverlapInfo>();

                //ricavo tutti gli indirizzi attraverso gli xpath specifici specificati all'intero della regola attraverso il tag idSource
                foreach (NodesIdentifierForAddressOverlap nodesIdentifierForAddressOverlap in _nodeIdentifierList)
                {
                    currentValues.AddRange(nodesIdentifierForAddressOverlap.GetValues(xmlDocument.Value));
                }

                discoveredAddressList.Add(xmlDocument.Key, currentValues);
            }

            //controllo per ogni progetto se l'insieme degli indirizzi presenti contiene degli indirizzi presenti tra la somma di quelli di tutti i progetti
            List<Guid> faultyGuids = new List<Guid>();
            Dictionary<Guid, AddressOverlapInfo> dctGuidAndAddress = new Dictionary<Guid, AddressOverlapInfo>();

            //per ogni progetto...
            //controllo se i suoi indirizzi ricadono in quelli degli altri progetti (per come vengono chiamate le funzioni utility, il primo
            //vettore di indirizzi passati "domina" sul secondo passato, quindi se avessi fatto l'inverso avrei perso parte dei risultati)
            List<string> overlaps = new List<string>();
            foreach (KeyValuePair<Guid, List<AddressOverlapInfo>> currentProject in discoveredAddressList)
            {
                Guid projectToEvaluate = currentProject.Key;
                List<List<AddressOverlapInfo>> alAddresses = new List<List<AddressOverlapInfo>>();

                //ricavo gli indirizzi di tutti i progetti tranne quello su cui sto effettuando la valutazione
                foreach (KeyValuePair<Guid, List<AddressOverlapInfo>> project in discoveredAddressList)
                {
                    if (!project.Key.Equals(projectToEvaluate))
                        alAddresses.Add(project.Value);
                }

                List<string> currentAddresses = SVMUtility.GetOccupiedAddresses(currentProject.Value);
                List<string> allOtherAddresses = SVMUtility.GetOccupiedAddresses(alAddresses);

                //se sono presenti indirizzi del progetto corrente negli altri progetti lo segnalo come un errore.
                //passo currentAddresses perché è quella che "domina"
                List<string> tmpOverlaps;
                if (SVMUtility.CheckOverlap(currentAddresses, allOtherAddresses, out tmpOverlaps))
                {
                    faultyGuids.Add(projectToEvaluate);

                    if (currentProject.Value.Count > 0)
                        dctGuidAndAddress.Add(projectToEvaluate, currentProject.Value[0]);

                    tmpOverlaps.ForEach(overlap =>
                    {
                        if (!overlaps.Contains(overlap))
                            overlaps.Add(overlap);
                    });
                }
            }

            if (faultyGuids.Count != 0)
            {
                ValidityItem vItem = new ValidityItem();
                vItem.Severity = this.GetSeverity();
                vItem.Guids = faultyGuids;
                vItem.AbsolutePath = (dctGuidAndAddress.Count > 0) ? dctGuidAndAddress[faultyGuids[0]].XPath : null;
                vItem.ItemValidityDescription = this.GetErrorMessage(new string[] { SVMUtility.GetListDescription(overlaps) });
                projectValidity.Add(vItem);
            }

            return projectValidity;
        }

        #endregion
    }
}
