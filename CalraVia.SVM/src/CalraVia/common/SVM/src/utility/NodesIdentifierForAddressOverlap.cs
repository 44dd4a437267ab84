using System;
using System.Collections.Generic;
using CalraVia.SVM.Utility;
using System.Xml;

namespace calravia.common.SVM.src.utility
{
    //Classe con cui si identificano i nodi da controllare con algoritmo per
    //sovrapposizioni indirizzi. Nota per sviluppatori: da qualche parte
    //andrebbero messe delle informazioni su quanti nodi riconosce il programma
    //e le loro modalità di utilizzo dato che ad esempio se è specificato l'upper
    //bound e l'indirizzo upper bound ossia il nodo specificato in upperBoundLeaf
    //è contrassegnato come unico ossia lowerbound = upperbound allora il nodo
    //specificato come upperBoundLeaf è inerte e ininfluente.
    internal class NodesIdentifierForAddressOverlap
    {
        private readonly NodesIdentifier _isSingleNode;
        private readonly NodesIdentifier _lowerBoundNode;
        private readonly NodesIdentifier _upperBoundNode;
        private readonly string _baseAddressLeaf;
        //indirizzo di base di default
        private const int _defaultBaseAddress = 0;
        private const string _isSingleNodeValue = "0";

        //costruttore basato su un solo nodo
        internal NodesIdentifierForAddressOverlap(NodesIdentifier lowerBoundNode, string baseAddressLeaf)
            : this(lowerBoundNode, null, null, baseAddressLeaf) { }

        //costruttore basato sui tre nodi
        internal NodesIdentifierForAddressOverlap(
            NodesIdentifier lowerBoundNode, 
            NodesIdentifier upperBoundNode, 
            NodesIdentifier isSingleNode, 
            string baseAddressLeaf)
        {
            this._baseAddressLeaf = baseAddressLeaf;
            this._lowerBoundNode = lowerBoundNode;
            this._upperBoundNode = upperBoundNode;
            this._isSingleNode = isSingleNode;
        }

        //usa la getBaseAddress e quindi comunque determina l'indirizzo di base
        internal static List<AddressOverlapInfo> GetValues(XmlDocument doc, NodesIdentifierForAddressOverlap addressOverlap)
        {
            int baseAddress = GetBaseAddress(doc, addressOverlap._baseAddressLeaf);

            //retVal è la lista finale con gli indirizzi che devono essere controllati
            List<AddressOverlapInfo> retVal = new List<AddressOverlapInfo>();

            /* la lista delle informazioni sui nodi singoli */
            List<DynamicValidationInfos> isSingleNodes = SVMUtility.RetrieveValues(doc, addressOverlap._isSingleNode);

            /* la lista dei nodi lowerBound */
            List<DynamicValidationInfos> lowerBoundNodes = SVMUtility.RetrieveValues(doc, addressOverlap._lowerBoundNode);

            /*la lista dei nodi upperBound*/
            List<DynamicValidationInfos> upperBoundNodes = SVMUtility.RetrieveValues(doc, addressOverlap._upperBoundNode);

            //controlla che esistano nodi contrassegnati come singolo, esiste upperBound
            bool isSingleNodesExists = isSingleNodes.Count > 0;
            bool upperBoundNodesExists = upperBoundNodes.Count > 0;


            string upperValue;

            foreach (DynamicValidationInfos upperInfo in lowerBoundNodes)
            {
                upperValue = null;

                if (isSingleNodesExists)
                {
                    DynamicValidationInfos isSingleInfo =
                        DynamicValidationInfos.GetSingleValidationInfoById(upperInfo.Id, isSingleNodes);

                    string isSingleValue = isSingleInfo.Value;
                    if (upperBoundNodesExists && !isSingleValue.Equals(_isSingleNodeValue))
                    {
                        upperValue = DynamicValidationInfos.GetSingleValidationInfoById(upperInfo.Id, upperBoundNodes).Value;
                    }
                }
                else if (upperBoundNodesExists)
                {
                    upperValue = DynamicValidationInfos.GetSingleValidationInfoById(upperInfo.Id, upperBoundNodes).Value;
                }

                int lowerValue;
                if (Int32.TryParse(upperInfo.Value, out lowerValue)) //lower valid int
                {
                    lowerValue += baseAddress;
                    if (upperValue == null)
                    {
                        retVal.Add(new AddressOverlapInfo(lowerValue.ToString(), upperInfo.Id, 
                            addressOverlap._lowerBoundNode, upperInfo.XPath));
                        continue;
                    }
                    int uValue;
                    if (Int32.TryParse(upperValue, out uValue)) //upper valid int
                    {
                        uValue += baseAddress;
                        for (long g = lowerValue; g <= uValue; g++)
                        {
                            retVal.Add(new AddressOverlapInfo
                            (
                                g.ToString()
                                , upperInfo.Id
                                , addressOverlap._lowerBoundNode
                                , upperInfo.XPath
                            ));
                        }
                    }
                }
                //altrimenti si continua
            }

            return retVal;
        }

        internal List<AddressOverlapInfo> GetValues(XmlDocument doc)
        {
            return GetValues(doc, this);
        }

        private static int GetBaseAddress(XmlDocument doc, string baseAddressLeaf)
        {
            if (doc == null || String.IsNullOrEmpty(baseAddressLeaf))
                return _defaultBaseAddress;
            
            try
            {
                XmlNode retVal = doc.SelectSingleNode(baseAddressLeaf);
                if (retVal == null)
                    return _defaultBaseAddress;

                int value;
                return (Int32.TryParse(retVal.InnerXml, out value)) ? value : _defaultBaseAddress;
            }
            catch
            {
                return _defaultBaseAddress;
            }
        }
    }

    internal class AddressOverlapInfo
    {
        internal string Value { get; set; }
        internal NodesIdentifier NodeIdentifier { get; set; }
        internal string Id { get; set; }
        internal string XPath { get; set; }

        internal AddressOverlapInfo(string value, string id, NodesIdentifier nid, string xPath)
        {
            this.Value = value;
            this.Id = id;
            this.NodeIdentifier = nid;
            this.XPath = xPath;
        }
    }

    internal struct EntityOverlap
    {
        internal string EntityId { get; set; }

        internal NodesIdentifier NodeIdentifier { get; set; }

        internal List<int> OverlappedAddresses { get; set; }
    }
}
