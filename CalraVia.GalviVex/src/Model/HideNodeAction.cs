/*
 * Hide action: the shared base constructor does all the parsing, and this class fixes the type to
 * HideNode.
 */
using System.Xml;

namespace CalraVia.GalviVex.Model
{
    internal sealed class HideNodeAction : EntityModelModifiedAction
    {
		#region Constructor
		internal HideNodeAction(XmlNode node, EventType eType) : base(ActionType.HideNode, node, eType) { }

        internal HideNodeAction() : base(ActionType.HideNode) { }
		#endregion

		#region Clone
		internal HideNodeAction Clone()
		{
			HideNodeAction retValue = new HideNodeAction();
			CloneFields(retValue);
			return retValue;
		}
		#endregion
    }
}
