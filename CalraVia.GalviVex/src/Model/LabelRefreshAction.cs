/*
 * Label refresh action: the base constructor does the parsing, and this class fixes the type to
 * LabelRefresh.
 */
using System.Xml;

namespace CalraVia.GalviVex.Model
{
    internal sealed class LabelRefreshAction : EntityModelModifiedAction
    {
		#region Constructor
		internal LabelRefreshAction(XmlNode node, EventType eType) : base(ActionType.LabelRefresh, node, eType) { }

        internal LabelRefreshAction() : base(ActionType.LabelRefresh) { }
		#endregion

		#region Clone
		internal LabelRefreshAction Clone()
		{
			LabelRefreshAction retValue = new LabelRefreshAction();
			CloneFields(retValue);
			return retValue;
		}
		#endregion
    }
}
