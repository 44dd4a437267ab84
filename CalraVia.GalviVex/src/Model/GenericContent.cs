/*
 * Content subtype adding an Encrypt flag; the constructor takes the entity type, and Clone copies
 * type, flag and the shared base fields.
 */
using System;
using System.Windows.Forms;

namespace CalraVia.GalviVex.Model
{
	internal class GenericContent : Content
	{

		internal bool Encrypt
		{
			get;
			set;
		}

		internal GenericContent(ModelEntityType entityType)
		{
			Type = entityType;
			Encrypt = false;
		}
		
		internal override Content Clone()
		{
            Content clonedContent = new GenericContent(this.Type) { Encrypt = this.Encrypt };

            this.CloneCommonFields(clonedContent);

            return clonedContent;
		}
	}
}
