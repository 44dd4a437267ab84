/*
 * Show action: the base constructor does the parsing, and this class fixes the type to ShowNode.
 */
using System.Xml;

namespace CalraVia.GalviVex.Model
{
    internal sealed class ShowNodeAction : EntityModelModifiedAction
    {
		#region Constructor
		internal ShowNodeAction(XmlNode node, EventType eType) : base(ActionType.ShowNode, node, eType) { }

        internal ShowNodeAction() : base(ActionType.ShowNode) { }
		#endregion

		#region Clone
		internal ShowNodeAction Clone()
		{
			ShowNodeAction retValue = new ShowNodeAction();
			CloneFields(retValue);
			return retValue;
		}
		#endregion
    }
}
