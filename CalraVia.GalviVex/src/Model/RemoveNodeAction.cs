/*
 * Remove-node action with no fields of its own; its configuration node is only needed to construct
 * it.
 */
using System;
using System.Xml;

namespace CalraVia.GalviVex.Model
{
    #region Remove Node Action
    internal sealed class RemoveNodeAction : Action
    {
        #region Constructors
        internal RemoveNodeAction(XmlNode node) : base()
        {
            ActionType = ActionType.RemoveNode;
        }

        /// <summary>
        /// Sets no ActionType; Clone relies on Action.CloneFields to copy it.
        /// </summary>
        internal RemoveNodeAction() : base()
        {
        }

		internal RemoveNodeAction Clone()
		{
			RemoveNodeAction retValue = new RemoveNodeAction();
			// This binds to the base CloneFields, which copies only ActionType.
			CloneFields(retValue);
			return retValue;
		}
        #endregion
    }
    #endregion
}
