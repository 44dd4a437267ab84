/*
 * Action that refers to a template by id; the id comes from the id attribute of the configuration
 * node's template child. Clone copies the type and the template id through CloneFields.
 */
using System;
using System.Xml;
using CalraVia.Core.Exceptions;
using CalraVia.Core.Validation;
using CalraVia.GalviVex.Localization;

namespace CalraVia.GalviVex.Model
{

    #region Add Node Action
    internal sealed class AddNodeAction : Action
    {
        #region Properties
        internal string TemplateId { get; set; }
        #endregion

        #region Constructor

        internal AddNodeAction(XmlNode node) : base()
        {
            ActionType = ActionType.AddNode;
            // The node must have a template child that carries an id attribute, because neither
            // lookup is checked.
            TemplateId = node.SelectSingleNode("template").Attributes["id"].Value;
        }

        internal AddNodeAction()
        {
            ActionType = ActionType.AddNode;
        }

		/// <summary>
		/// The parameter type makes this an overload, not an override, so it runs when the static
		/// type is AddNodeAction, as it is in Clone.
		/// </summary>
		internal void CloneFields(AddNodeAction target)
		{
			base.CloneFields(target);
			target.TemplateId = TemplateId;
		}

		internal AddNodeAction Clone()
		{
			AddNodeAction retValue = new AddNodeAction();
			CloneFields(retValue);
			return retValue;
		}
        #endregion
    }
    #endregion
}
