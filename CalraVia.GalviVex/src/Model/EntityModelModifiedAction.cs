/*
 * Shared base for the actions that react to a change in the model (hide, show and label refresh).
 * The XML constructor reads the target node id, the origin (a column key or a parameter id,
 * depending on the event type) and one optional condition, either an exact value or a regular
 * expression. It rejects combinations the rules do not allow. TestAction checks a changed value
 * against that condition, and UpdInternalReferences rewrites parameter references when a node is
 * cloned.
 */
using System;
using System.Xml;
using CalraVia.Core.Exceptions;
using CalraVia.Core.Validation;

namespace CalraVia.GalviVex.Model
{
    #region Entity model modified action
    internal class EntityModelModifiedAction : Action
    {
        #region Const

        protected const string _columnKeyXmlAtt = "columnKey";
        protected const string _parameterIdXmlAtt = "parameterID";
        protected const string _nodeIdXmlAtt = "nodeID";
        protected const string _valueXmlAtt = "value";
        protected const string _regExpXmlAtt = "regExp";
        #endregion

        #region Properties
        internal string ColumnKey { get; set; }
        internal string parameterId { get; set; }
        internal string treeNodeId { get; set; }
        internal string value { get; set; }
        internal string regExp { get; set; }
        #endregion

        #region Constructor

        internal EntityModelModifiedAction() { }
        internal EntityModelModifiedAction(ActionType currAction)
        {
            this.ActionType = currAction;
        }

        internal EntityModelModifiedAction(ActionType currAction, XmlNode node, EventType eType)
        {
            this.ActionType = currAction;

            XmlAttribute nodeAtt = null;
            // The node id is optional unless the event is OnSetParamValue, or OnCellValueModified
            // with HideNode or ShowNode.
            if ((nodeAtt = node.Attributes[_nodeIdXmlAtt]) != null)
                treeNodeId = nodeAtt.Value;
            else if ((eType == EventType.OnCellValueModified && (ActionType == ActionType.HideNode || ActionType == ActionType.ShowNode)) || 
                     (eType == EventType.OnSetParamValue))
                throw new BTException(Localization.Localize.GetString("err.XmlConfFile.HideShowRefreshNoNodeId"));

            XmlAttribute columnKeyAtt, paramIdAtt;

            // Only the origin attribute for the event type is read: columnKey for cell edits,
            // parameterID for the parameter and string events.
            if (eType == EventType.OnCellValueModified)
            {
                columnKeyAtt = null;
                if ((columnKeyAtt = node.Attributes[_columnKeyXmlAtt]) != null)
                    ColumnKey = columnKeyAtt.Value;
            }
			else if (eType == EventType.OnSetParamValue || eType == EventType.OnStringValueModified)
            {
                paramIdAtt = null;
                if ((paramIdAtt = node.Attributes[_parameterIdXmlAtt]) != null)
                    parameterId = paramIdAtt.Value;
            }

            // Every action needs an origin; any other event type reads neither attribute, so it
            // always fails here.
            if (string.IsNullOrEmpty(ColumnKey) && string.IsNullOrEmpty(parameterId))
                throw new BTException(Localization.Localize.GetString("err.XmlConfFile.HideShowRefreshNoOrigin"));
            
            XmlAttribute valueAtt = null;
            if ((valueAtt = node.Attributes[_valueXmlAtt]) != null)
                value = valueAtt.Value;

            XmlAttribute regExp_Att = null;
            if ((regExp_Att = node.Attributes[_regExpXmlAtt]) != null)
                regExp = regExp_Att.Value;

            // A value and a regExp cannot both be set; at most one condition is allowed.
            if (!string.IsNullOrEmpty(value) && !string.IsNullOrEmpty(regExp))
                throw new BTException(Localization.Localize.GetString("err.XmlConfFile.HideShowRefreshTooManyConditions"));            
        }

        #endregion

        #region Utility

        /// <summary>
        /// An empty condition passes; an exact value needs equal text from ToString, and a regExp
        /// must match. For example, with value "1", the inputs 1 and "1" pass and "01" fails.
        /// modelEntityValue must not be null when a condition is set.
        /// </summary>
        internal bool TestAction(object modelEntityValue)
        {
            bool retValue = true;
            if (!string.IsNullOrEmpty(value) && value != modelEntityValue.ToString())
                retValue = false;
            else if (!string.IsNullOrEmpty(regExp) && !Validator.CheckRegex(modelEntityValue.ToString(), regExp))
                retValue = false;
            return retValue;
        }
		private string GetUpdParameterId(System.Collections.Generic.Dictionary<string, string> oldPidNewPid)
		{
			string valueRestore = parameterId;
			if (!string.IsNullOrEmpty(parameterId))
			{
				// The parameter id is rewritten with the third argument set to true, unlike value
				// and regExp.
				valueRestore = Node.GetClonedExpression(parameterId, oldPidNewPid,true);
			}
			return valueRestore;
		}
		private string GetUpdValue(System.Collections.Generic.Dictionary<string, string> oldPidNewPid)
		{
			string valueRestore = value;
			if (!string.IsNullOrEmpty(value))
			{
				valueRestore = Node.GetClonedExpression(value, oldPidNewPid);
			}
			return valueRestore;
		}
		private string GetUpdRegExp(System.Collections.Generic.Dictionary<string, string> oldPidNewPid)
		{
			string valueRestore = regExp;
			if (!string.IsNullOrEmpty(regExp))
			{
				valueRestore = Node.GetClonedExpression(regExp, oldPidNewPid);
			}
			return valueRestore;
		}
        /// <summary>
        /// Maps old parameter ids to new ones in parameterId, value and regExp; empty fields stay
        /// as they are, and treeNodeId and ColumnKey are not rewritten.
        /// </summary>
        internal void UpdInternalReferences(System.Collections.Generic.Dictionary<string, string> oldPidNewPid)
        {
            parameterId = GetUpdParameterId(oldPidNewPid);
            value = GetUpdValue(oldPidNewPid);
			regExp = GetUpdRegExp(oldPidNewPid);
        }
		#endregion

		#region Clone
		/// <summary>
		/// Copies every field, so a clone made by the parameterless constructor gets its ActionType
		/// here.
		/// </summary>
		internal void CloneFields(EntityModelModifiedAction target)
		{
			base.CloneFields(target);
			target.ActionType = ActionType;
			target.ColumnKey = ColumnKey;
			target.parameterId = parameterId;
			target.regExp = regExp;
			target.value = value;
			target.treeNodeId = treeNodeId;
		}

		internal EntityModelModifiedAction Clone()
		{
			EntityModelModifiedAction retValue = new EntityModelModifiedAction();
			CloneFields(retValue);
			return retValue;
		}
		#endregion
    }
    #endregion
}
