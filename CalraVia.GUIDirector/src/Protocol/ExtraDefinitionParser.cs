/*
 * Reads an XML extras node into an ExtrasDefinition. The optional project element becomes a
 * ProjectFileDefinition, and the upload, download and firmwareUpdate elements each become a
 * ProtocolOperationDefinition stored by operation type. Every one of these holds the "item"
 * children of its element, parsed into ExtraItemDefinition objects that carry dir, mandatory,
 * action, confDependant and nested dep/item dependencies. Items that contain a conversions child
 * become the ExtraItemDefinitionForProtocolOperation subtype instead. Non-BTException errors
 * during parsing are rethrown as BTException with the failing node's OuterXml, and the resulting
 * ExtrasDefinition answers later queries over those item lists.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml;
using CalraVia.Core.Exceptions;
using CalraVia.Core.FileManagement;
using CalraVia.Protocol.ProtocolManager;
using CalraVia.Protocol.ProtocolManager.Common;
using CalraVia.Protocol.ProtocolManager.Common.Model.DevInfos;

namespace CalraVia.GUIDirector.Protocol
{
  /// <summary>
  /// Only ParseExtraDefinition is reachable from outside; the other methods are recursive helpers
  /// that each return null for a null node.
  /// </summary>
  internal static class ExtraDefinitionParser
  {
    #region const
    /// <summary>
    /// Each of these names is used as a relative XPath through SelectSingleNode, so it matches only
    /// a direct child element, and only the first one found.
    /// </summary>
    const string _projectConst = "project";
    const string _uploadConst = "upload";
    const string _downloadConst = "download";
    const string _fwUpdateConst = "firmwareUpdate";
    const string _conversionsConst = "conversions";

    const string _dir = "dir";
    #endregion

    #region Defaults
    /// <summary>
    /// Used when the attribute is absent; TryParse also writes false or 0 when parsing fails, which
    /// matches these defaults only while they stay false and 0.
    /// </summary>
    const bool _mandatoryDefaultValue = false;
    const bool _confDependantDefaultValue = false;
    const int _actionDefaultValue = 0;
    #endregion


    /// <summary>
    /// A missing child element just leaves its part unset: with no project element
    /// ProjectDefinition stays null, and with no operation elements OperationsDefinition stays
    /// null. Each operation type is added at most once here, so the duplicate check in
    /// AddOperationDefinition cannot fire during a single call.
    /// </summary>
    internal static ExtrasDefinition ParseExtraDefinition(XmlNode extraNode)
    {
      //construction of result
      ExtrasDefinition retVal = new ExtrasDefinition();

      //project node
      XmlNode projectNode = extraNode.SelectSingleNode(_projectConst);
      if (projectNode != null)
      {
        // The project queries on ExtrasDefinition read ProjectDefinition directly, so they require
        // this branch to have run.
        retVal.ProjectDefinition = ParseProjectDefinition(projectNode);
      }

      //upload node
      XmlNode uploadNode = extraNode.SelectSingleNode(_uploadConst);
      if (uploadNode != null)
      {
        retVal.AddOperationDefinition(ParseOperationDefinition(uploadNode, OperationType.Upload));
      }

      //download node
      XmlNode downloadNode = extraNode.SelectSingleNode(_downloadConst);
      if (downloadNode != null)
      {
        retVal.AddOperationDefinition(ParseOperationDefinition(downloadNode, OperationType.Download));
      }

      //firmwareupdate node
      XmlNode fwUpdateNode = extraNode.SelectSingleNode(_fwUpdateConst);
      if (fwUpdateNode != null)
      {
        retVal.AddOperationDefinition(ParseOperationDefinition(fwUpdateNode, OperationType.FirmwareUpdate));
      }

      //return result
      return retVal;
    }

    private static ProjectFileDefinition ParseProjectDefinition(XmlNode projectDefNode)
    {
      if (projectDefNode == null)
      {
        return null;
      }

      try
      {
        ProjectFileDefinition retVal = new ProjectFileDefinition();
        try
        {
          // The Attributes indexer yields null when "dir" is missing, so reading Value throws
          // NullReferenceException, which is turned into a BTException with a specific message.
          retVal.ProjectXmlDir = projectDefNode.Attributes[ExtraDefinitionParser._dir].Value;
        }
        catch (NullReferenceException)
        {
          throw new CalraVia.Core.Exceptions.BTException(string.Format("dir attribute is mandatory in project definition{0}{1}", Environment.NewLine, projectDefNode.OuterXml));
        }
        retVal.ExtraDefinitions = ExtraDefinitionParser.ParseExtraItemDefinitions(projectDefNode);
        return retVal;
      }
      catch(Exception e)
      { 
        // A BTException from inside, such as the missing dir error, keeps its own message; any
        // other exception is wrapped with the generic message and the node's XML.
        if(e is CalraVia.Core.Exceptions.BTException)
        {
          throw e;
        }
        else
        {
          throw new CalraVia.Core.Exceptions.BTException(string.Format("unable to parse project definition{0}{1}", Environment.NewLine, projectDefNode.OuterXml));
        }
      }
    }


    private static ProtocolOperationDefinition ParseOperationDefinition(XmlNode operationDefNode, OperationType operationType)
    {
      if (operationDefNode == null)
      {
        return null;
      }

      try
      {
        ProtocolOperationDefinition retVal = new ProtocolOperationDefinition();
        retVal.OperationType = operationType;
        // Pre- and post-messages are read from the same operation node by UserMessage.
        retVal.PreMessages = UserMessage.PreMessagesFromXml(operationDefNode);
        retVal.PostMessages = UserMessage.PostMessagesFromXml(operationDefNode);
        // setResources is optional; leaving SetResources unset makes IsSetResourcesMethodNeeded
        // return false for this operation.
        XmlAttribute setResourceAttribute = operationDefNode.Attributes["setResources"];
        if (setResourceAttribute != null)
        {
          retVal.SetResources = setResourceAttribute.Value;
        }
        retVal.ExtraDefinitions = ExtraDefinitionParser.ParseExtraItemDefinitions(operationDefNode);
        return retVal;
      }
      catch (Exception e)
      {
        if (e is CalraVia.Core.Exceptions.BTException)
        {
          throw e;
        }
        else
        {
          throw new CalraVia.Core.Exceptions.BTException(string.Format("unable to parse protocol definition({2}){0}{1}", Environment.NewLine, operationDefNode.OuterXml, operationType));
        }
      }
    }

    /// <summary>
    /// ChildNodes includes text, comments and non-item elements; ParseExtraItemDefinition returns
    /// null for those, so only item elements are kept, in document order.
    /// </summary>
    private static List<ExtraItemDefinition> ParseExtraItemDefinitions(XmlNode n)
    {
      List<ExtraItemDefinition> retVal = new List<ExtraItemDefinition>();
      foreach (XmlNode nn in n.ChildNodes)
      {
        ExtraItemDefinition extraItem = ExtraDefinitionParser.ParseExtraItemDefinition(nn);
        if (extraItem != null)
        {
          retVal.Add(extraItem);
        }
      }
      return retVal;
    }
    private static ExtraItemDefinition ParseExtraItemDefinition(XmlNode extraDefNode)
    {
      // This filter also applies to nodes reached through dep/item recursion, though that XPath
      // already selects only item elements.
      if (extraDefNode == null || extraDefNode.NodeType != XmlNodeType.Element || extraDefNode.Name != "item")
      {
        return null;
      }

      try
      {
        //construction of result
        ExtraItemDefinition retVal;

        //conversions
        XmlNode conversionsNode = extraDefNode.SelectSingleNode(_conversionsConst);
        // Finding a conversions child selects the subtype that GetExtraItemDefinitionByType later
        // filters on. The whole item node, not the conversions node, is passed to
        // ConversionsFromExtraItem.
        if (conversionsNode != null)
        {
          retVal = new ExtraItemDefinitionForProtocolOperation()
          {
            ConversionList = Conversions.ConversionsFromExtraItem(extraDefNode)
          };
        }
        else
        {
          retVal = new ExtraItemDefinition();
        }

        //dir
        string dir = null;
        try
        {          
          // A missing dir attribute makes the indexer return null, and the resulting
          // NullReferenceException becomes a BTException, so every parsed item has a non-null Dir.
          dir = extraDefNode.Attributes[ExtraDefinitionParser._dir].InnerText;
        }
        catch (NullReferenceException)
        {
          throw new CalraVia.Core.Exceptions.BTException(string.Format("dir attribute is mandatory for extra definition{0}{1}", Environment.NewLine, extraDefNode.OuterXml));
        }

        //mandatory
        bool mandatory = ExtraDefinitionParser._mandatoryDefaultValue;
        if(extraDefNode.Attributes["mandatory"] != null)
        {
          // bool.TryParse ignores case, so "True" gives true, while "yes" or "1" fail and leave
          // mandatory false.
          bool.TryParse(extraDefNode.Attributes["mandatory"].InnerText, out mandatory);
        }

        //action 
        int actionVal = ExtraDefinitionParser._actionDefaultValue;
        if(extraDefNode.Attributes["action"] != null)
        {
          // For example, action="2" gives 2 and action="abc" gives 0. The rule builders later turn
          // this number into an Rx or Tx action enum.
          Int32.TryParse(extraDefNode.Attributes["action"].InnerText, out actionVal);
        }

        //conf dependant
        bool confDep = ExtraDefinitionParser._confDependantDefaultValue;
        if (extraDefNode.Attributes["confDependant"] != null)
        {
          bool.TryParse(extraDefNode.Attributes["confDependant"].InnerText, out confDep);
        }
        
        //out result construction
        retVal.Action = actionVal;
        retVal.ConfDependant = confDep;
        retVal.Dir = dir;
        retVal.Mandatory = mandatory;

        //dependencies
        XmlNodeList depNodes = extraDefNode.SelectNodes("dep/item");
        if(depNodes != null && depNodes.Count > 0)
        {
          foreach(XmlNode d in depNodes)
          {
            ExtraItemDefinition depItem = ParseExtraItemDefinition(d);
            retVal.AddDependantItem(depItem);
          }
        }
        //return result
        return retVal;
      }
      catch (Exception e)
      {
        if (e is CalraVia.Core.Exceptions.BTException)
        {
          throw e;
        }
        else
        {
          throw new CalraVia.Core.Exceptions.BTException(string.Format("unable to parse extra item definition{0}{1}", Environment.NewLine, extraDefNode.OuterXml));
        }
      }
    }
  }

  #region "***ExtraDefinition***"
  /// <summary>
  /// Holds one parsed item. The constructor creates DependantItems so that the rule builders can
  /// iterate it without a null check.
  /// </summary>
  internal class ExtraItemDefinition
  {
    internal string Dir { get; set; }
    internal bool Mandatory { get; set; }
    internal int Action { get; set; }
    internal bool ConfDependant { get; set; }
    internal List<ExtraItemDefinition> DependantItems { get; set; }

    internal ExtraItemDefinition()
    {
      DependantItems = new List<ExtraItemDefinition>();
    }

    /// <summary>
    /// The null check covers a caller that set DependantItems to null through the public setter.
    /// </summary>
    internal void AddDependantItem(ExtraItemDefinition item)
    {
      if (DependantItems == null)
      {
        DependantItems = new List<ExtraItemDefinition>();
      }
      DependantItems.Add(item);
    }

    /// <summary>
    /// The text omits ConfDependant and the dependencies.
    /// </summary>
    public override string ToString()
    {
      try
      {
        return string.Format("DIR:{0};MANDATORY:{1};ACTION:{2}", Dir, Mandatory, Action);
      }
      catch
      {
        return base.ToString();
      }
    }
  }
  /// <summary>
  /// Created only for items that contain a conversions child.
  /// </summary>
  internal class ExtraItemDefinitionForProtocolOperation : ExtraItemDefinition
  {
    internal List<Conversion> ConversionList { get; set; }
  }


  internal class ExtrasDefinition
  {
    internal ProjectFileDefinition ProjectDefinition { get; set; }
    internal Dictionary<OperationType, ProtocolOperationDefinition> OperationsDefinition { get; set; }

    /// <summary>
    /// The dictionary is created on first use. A second definition for the same OperationType
    /// throws a BTException instead of replacing the first.
    /// </summary>
    internal void AddOperationDefinition(ProtocolOperationDefinition operationDefinition)
    {
      if (OperationsDefinition == null)
      {
        OperationsDefinition = new Dictionary<OperationType, ProtocolOperationDefinition>();
      }

      if (OperationsDefinition.ContainsKey(operationDefinition.OperationType))
      {
        throw new CalraVia.Core.Exceptions.BTException(string.Format("The operation {0} is defined twice", operationDefinition.OperationType));
      }
      
      OperationsDefinition.Add(operationDefinition.OperationType, operationDefinition);
    }

    /// <summary>
    /// Returns null when no upload operation was defined, and an empty list when it was defined
    /// with no items. Upload builds Rx rules, while download and firmware update build Tx rules
    /// that also carry ConfDependant.
    /// </summary>
    internal List<ExtraFileRule> GetRulesForUpload()
    {
      ProtocolOperationDefinition protocolDef = GetProtocolOperationDefinitionByType(OperationType.Upload);
      if (protocolDef != null)
      {
        return ExtrasDefinition.GetRxRules(protocolDef.ExtraDefinitions);
      }
      return null;
    }

    internal List<ExtraFileRule> GetRulesForDownload()
    {
      ProtocolOperationDefinition protocolDef = GetProtocolOperationDefinitionByType(OperationType.Download);
      if (protocolDef != null)
      {
        return ExtrasDefinition.GetTxRules(protocolDef.ExtraDefinitions);
      }
      return null;
    }

    internal List<ExtraFileRule> GetRulesForFwUpdate()
    {
      ProtocolOperationDefinition protocolDef = GetProtocolOperationDefinitionByType(OperationType.FirmwareUpdate);
      if (protocolDef != null)
      {
        return ExtrasDefinition.GetTxRules(protocolDef.ExtraDefinitions);
      }
      return null;
    }

    /// <summary>
    /// Builds one BTFileInfo per upload item, with only ExtraXmlInfo.Dir filled in.
    /// </summary>
    internal List<BTFileInfo> GetBTFileInfoListForUpload()
    {
      ProtocolOperationDefinition protocolDef = GetProtocolOperationDefinitionByType(OperationType.Upload);
      if (protocolDef != null)
      {
        return ExtrasDefinition.GetBTFileInfoListForUpload(protocolDef.ExtraDefinitions);
      }
      return null;
    }

    internal bool ProjectExtraListContainsDir(string dir)
    {
      // Requires that a project element was parsed, because ProjectDefinition is dereferenced
      // directly here and in the other two project queries.
      return ExtrasDefinition.DoesExtraListContainsDir(ProjectDefinition.ExtraDefinitions, dir);
    }

    internal bool DownloadExtraListContainsDir(string dir)
    {
      ProtocolOperationDefinition protocolDef = GetProtocolOperationDefinitionByType(OperationType.Download);
      // An undefined download operation yields false rather than an error.
      return (protocolDef != null) ? ExtrasDefinition.DoesExtraListContainsDir(protocolDef.ExtraDefinitions, dir) : false;
    }

    internal bool FwUpdateExtraListContainsDir(string dir)
    {
      ProtocolOperationDefinition protocolDef = GetProtocolOperationDefinitionByType(OperationType.FirmwareUpdate);
      return (protocolDef != null) ? ExtrasDefinition.DoesExtraListContainsDir(protocolDef.ExtraDefinitions, dir) : false;
    }

    internal string GetProjectExtraListPattern()
    {
      return ExtrasDefinition.GetExtraListPattern(ProjectDefinition.ExtraDefinitions);
    }

    internal List<string> GetProjectMandatoryDirs()
    {
      return ExtrasDefinition.GetMandatoryDirs(ProjectDefinition.ExtraDefinitions);
    }

    /// <summary>
    /// Returns true only when the operation exists and its setResources value is non-empty. For
    /// example, setResources="" returns false with resourcesFileName set to "", and an undefined
    /// operation returns false with null.
    /// </summary>
    internal bool IsSetResourcesMethodNeeded(OperationType operationType, out string resourcesFileName)
    {
      resourcesFileName = null;

      ProtocolOperationDefinition protocolDef = GetProtocolOperationDefinitionByType(operationType);
      if (protocolDef == null)
      {
        return false;
      }

      resourcesFileName = protocolDef.SetResources;
      return !string.IsNullOrEmpty(resourcesFileName);
    }

    internal List<ExtraItemDefinitionForProtocolOperation> GetExtraItemDefinitionByType(OperationType operationType)
    {
      ProtocolOperationDefinition protocolDef = GetProtocolOperationDefinitionByType(operationType);
      if (protocolDef == null)
        return null;

      // Keeps only items parsed with a conversions child. The result is null if the operation is
      // undefined, or an empty list if none of its items have conversions.
      IEnumerable<ExtraItemDefinitionForProtocolOperation> retE = protocolDef.ExtraDefinitions.Where(ntt => ntt is ExtraItemDefinitionForProtocolOperation).Select(ntt => ntt as ExtraItemDefinitionForProtocolOperation);
      return retE.ToList();
    }


    private ProtocolOperationDefinition GetProtocolOperationDefinitionByType(OperationType operationType)
    {
      // Both a missing dictionary and a missing key give null, which every caller checks.
      if (OperationsDefinition == null || !OperationsDefinition.ContainsKey(operationType))
      {
        return null;
      }
      return OperationsDefinition[operationType];
    }

    private static List<ExtraFileRule> GetRxRules(List<ExtraItemDefinition> list)
    {
      List<ExtraFileRule> rList = new List<ExtraFileRule>();
      list.ForEach(extraItem =>
        {
          // The action number is formatted as a string and parsed back, so action 2 becomes the
          // enum member whose value is 2. Enum.Parse accepts a numeric string even when no member
          // has that value.
          ExtraFileRule.RxActionVal rxVal = (ExtraFileRule.RxActionVal)Enum.Parse(typeof(ExtraFileRule.RxActionVal), extraItem.Action.ToString());
          ExtraFileRule rule = new ExtraFileRule(extraItem.Dir, rxVal);
          // Only the Dir of each direct dependant is added; the dependants' own nested deps are
          // not walked.
          foreach (ExtraItemDefinition di in extraItem.DependantItems)
          {
            rule.AddDependecy(di.Dir);
          }
          rList.Add(rule);
        }
        );
      return rList;
    }

    private static List<ExtraFileRule> GetTxRules(List<ExtraItemDefinition> list)
    {
      List<ExtraFileRule> rList = new List<ExtraFileRule>();
      list.ForEach(extraItem =>
      {
        ExtraFileRule.TxActionVal txVal = (ExtraFileRule.TxActionVal)Enum.Parse(typeof(ExtraFileRule.TxActionVal), extraItem.Action.ToString());
        // Tx rules also pass ConfDependant, which the Rx rules leave out.
        ExtraFileRule rule = new ExtraFileRule(extraItem.Dir, txVal, extraItem.ConfDependant);
        foreach (ExtraItemDefinition di in extraItem.DependantItems)
        {
          rule.AddDependecy(di.Dir);
        }
        rList.Add(rule);
      }
      );
      return rList;
    }

    private static List<BTFileInfo> GetBTFileInfoListForUpload(List<ExtraItemDefinition> list)
    {
      List<BTFileInfo> rList = new List<BTFileInfo>();
      list.ForEach(extraItem =>
       {
         BTFileInfo fileInfo = new BTFileInfo();
         fileInfo.ExtraXmlInfo = new ExtraXmlInfo();
         fileInfo.ExtraXmlInfo.Dir = extraItem.Dir;
         rList.Add(fileInfo);
       }
        );
      return rList;
    }

    /// <summary>
    /// Compares with string.Equals, which is ordinal and case-sensitive, and scans the whole list
    /// with no early exit.
    /// </summary>
    private static bool DoesExtraListContainsDir(List<ExtraItemDefinition> list, string dir)
    {
      bool rValue = false;
      list.ForEach(extraItem =>
      {
        if (extraItem.Dir.Equals(dir))
        {
          rValue = true;
        }
      }
       );
      return rValue;
    }

    /// <summary>
    /// Joins each dir with a ".xtz" suffix, separated by semicolons. For example, dirs "a" and "b"
    /// give "a.xtz;b.xtz", and an empty list gives an empty string.
    /// </summary>
    private static string GetExtraListPattern(List<ExtraItemDefinition> list)
    {
      string retValue = string.Empty;
      list.ForEach(extraItem =>
         {
           string currentVal = string.Format("{0}.xtz", extraItem.Dir);
           // currentVal always ends in ".xtz", so retValue is empty only before the first item.
           if (string.IsNullOrEmpty(retValue))
           {
             retValue = currentVal;
           }
           else
           {
             retValue = string.Format("{0};{1}", retValue, currentVal);
           }
         }
        );
      return retValue;
    }

    /// <summary>
    /// Only top-level items are checked; a mandatory flag on a dependant item is not included.
    /// </summary>
    private static List<string> GetMandatoryDirs(List<ExtraItemDefinition> list)
    {
      List<string> rList = new List<string>();
      list.ForEach(extraItem =>
      {
        if (extraItem.Mandatory)
        {
          rList.Add(extraItem.Dir);
        }
      }
       );
      return rList;
    }
  }
  #endregion

}
