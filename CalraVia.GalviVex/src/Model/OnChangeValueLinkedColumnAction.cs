/*
 * Action carrying the external entities and column links involved when a linked column's value
 * changes. They are parsed from ExternalEntity children in the same way as the add or remove
 * action. Cloning copies the type and builds a new list of cloned entities.
 */
using System;
using System.Xml;
using CalraVia.Core.Exceptions;
using CalraVia.Core.Validation;
using CalraVia.GalviVex.Localization;
using System.Collections.Generic;

namespace CalraVia.GalviVex.Model
{

    #region OnChangeValueLinkedColumn Action
    internal sealed class OnChangeValueLinkedColumnAction : Action
    {
        #region Properties
        internal List<ExternalEntity> ExternalEntities { get; private set; }
        #endregion

        #region Constructor

        internal OnChangeValueLinkedColumnAction(XmlNode node)
            : base()
        {
            ActionType = ActionType.OnChangeValueLinkedColumn;

            // Created before the loop so an element with no valid entities yields an empty list,
            // not null.
            ExternalEntities = new List<ExternalEntity>();
            XmlNodeList childNodes = node.ChildNodes;
            for (int i = 0, n = childNodes.Count; i < n; i++)
            {
                ExternalEntity externalEntity;
                if (ExternalEntity.ParseExternalEntity(childNodes[i], out externalEntity))
                {
                    ExternalEntities.Add(externalEntity);
                }
            }
        }
        #endregion

        #region Utility

        /// <summary>
        /// Leaves ActionType and ExternalEntities unset; Clone fills both through CloneFields.
        /// </summary>
        internal OnChangeValueLinkedColumnAction()
        {

        }

		internal void CloneFields(OnChangeValueLinkedColumnAction target)
		{
			base.CloneFields(target);
			// A new list with cloned entries lets the clone be changed without touching the
			// original.
			target.ExternalEntities = new List<ExternalEntity>();
			foreach (var entry in this.ExternalEntities)
			{
				target.ExternalEntities.Add(entry.Clone());
			}
		}

		internal OnChangeValueLinkedColumnAction Clone()
		{
			OnChangeValueLinkedColumnAction retValue = new OnChangeValueLinkedColumnAction();
			CloneFields(retValue);
			return retValue;
		}
        #endregion
    }
    #endregion
}
