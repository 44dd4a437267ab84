/*
 * Base type for the actions read from the XML configuration, carrying only the ActionType that
 * tells the subclasses apart. Clone dispatches on that type to the matching subclass's own Clone.
 * IsModificationActions picks out the actions that change how existing nodes are shown.
 */
using System;
using CalraVia.Core.Exceptions;
using CalraVia.Core.Validation;

namespace CalraVia.GalviVex.Model
{
    #region Action
    internal class Action
    {
        #region Properties
        internal ActionType ActionType { get; set; }
        #endregion

        #region Constructor

        public Action()
        {
        }

        /// <summary>
        /// Copies the base field; subclasses add overloads for their own type that call this one
        /// first.
        /// </summary>
        internal virtual void CloneFields(Action target)
        {
            target.ActionType = this.ActionType;
        }

        internal Action Clone()
        {
            Action retValue = new Action();

            // The switch uses ActionType instead of a virtual call, so an object's ActionType must
            // match its runtime class or the cast yields null; any other type returns a new plain
            // Action.
            switch (this.ActionType)
            {
                case ActionType.AddNode:
                    return (this as AddNodeAction).Clone();
                case ActionType.AddOrRemoveItemToExternalEntity:
                    return (this as AddOrRemoveItemToExternalEntityAction).Clone();
                case ActionType.HideNode:
                    return (this as HideNodeAction).Clone();
                case ActionType.LabelRefresh:
                    return (this as LabelRefreshAction).Clone();
                case ActionType.OnChangeValueLinkedColumn:
                    return (this as OnChangeValueLinkedColumnAction).Clone();
                case ActionType.RemoveNode:
                    return (this as RemoveNodeAction).Clone();
                case ActionType.ShowNode:
                    return (this as ShowNodeAction).Clone();
                default:
                    break;
            }

            return retValue;
        }

        /// <summary>
        /// True only for HideNode, ShowNode and LabelRefresh, the three types backed by
        /// EntityModelModifiedAction subclasses.
        /// </summary>
        internal static bool IsModificationActions(Action testAction)
        {
			if (testAction.ActionType == ActionType.HideNode ||
				testAction.ActionType == ActionType.ShowNode ||
				testAction.ActionType == ActionType.LabelRefresh)
            {
				return true;
            }
			return false;
        }
        #endregion
    }
	#endregion
}
