/*
 * Action that lists the external entities whose items are added or removed, read from the
 * ExternalEntity children of its configuration node. Children that do not parse are skipped, so an
 * element with no valid entities yields an empty list. Cloning gives a new list of cloned
 * entities.
 */
using System;
using System.Xml;
using CalraVia.Core.Exceptions;
using CalraVia.Core.Validation;
using CalraVia.GalviVex.Localization;
using System.Collections.Generic;

namespace CalraVia.GalviVex.Model
{
    #region Add or remove External Entity Action
    internal sealed class AddOrRemoveItemToExternalEntityAction : Action
    {
        #region Constructor

        internal AddOrRemoveItemToExternalEntityAction(XmlNode node)
            : base()
        {
            ActionType = ActionType.AddOrRemoveItemToExternalEntity;

            // The list is always created, even when no child parses.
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

        /// <summary>
        /// Leaves ActionType and ExternalEntities unset; Clone uses it and then fills both through
        /// CloneFields.
        /// </summary>
        internal AddOrRemoveItemToExternalEntityAction()
        {

        }

        internal List<ExternalEntity> ExternalEntities { get; private set; }

		internal void CloneFields(AddOrRemoveItemToExternalEntityAction target)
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

		internal AddOrRemoveItemToExternalEntityAction Clone()
		{
			AddOrRemoveItemToExternalEntityAction retValue = new AddOrRemoveItemToExternalEntityAction();
			CloneFields(retValue);
			return retValue;
		}
		#endregion
    }
    #endregion
}
