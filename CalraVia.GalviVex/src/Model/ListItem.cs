using System;
using System.Text;
using CalraVia.GalviVex.Localization;

namespace CalraVia.GalviVex.Model
{
	/// <summary>
	/// Classe usata per rappresentare un'elemento in una lista a discesa della gui
	/// </summary>
	class ListItem
	{		
		#region Costruttori

		internal ListItem()
		{
			this.Tag = "";
			this.Text = "";
			this.Value = "";
			this.Image = "";
			this.Localizable = true;
		}

		internal ListItem(string tag, 
                      string value, 
                      bool localizable,
                      string img) : this()
		{
			this.Tag = tag;
			this.Value = value;			
			this.Localizable = localizable;
			this.Image = img;
			this.Localize();
		}

    internal ListItem(string tag,
                      string text,
                      string value,
                      bool localizable,
                      string img)
      : this()
    {
      this.Tag = tag;
      this.Text = text;
      this.Value = value;
      this.Localizable = localizable;
      this.Image = img;
    }

		#endregion

		#region Proprietà		
		
		/// <summary>
		/// Proprietà che rappresenta il codice del tag da localizzare
		/// </summary>
		internal string Tag { get; set; }

		/// <summary>
		/// Proprietà che rappresenta il testo visualizzato nella combobox
		/// </summary>
		internal string Text { get; set; }

		/// <summary>
		/// Proprietà che rappresenta il valore associato della combobox
		/// </summary>
		internal string Value { get; set; }

		/// <summary>
		/// Proprietà che definisce se il valore è localizzabile o meno
		/// </summary>
		internal bool Localizable { get; set; }

		/// <summary>
		/// Proprietà che rappresenta l'immagine associata al testo
		/// </summary>
		internal string Image { get; set; }

		#endregion

		#region Metodi
		/// <summary>
		/// Metodo adibito alla localizzazione del testo partendo dal tag
		/// </summary>
		internal void Localize()
		{
			if (this.Localizable)
				this.Text = Localization.Localize.GetString(this.Tag);
		} 		
		#endregion

		#region Metodi Override

		public override bool Equals(object obj)
		{
			if (obj == null) return false;
			if ((obj is ListItem) == false) return false;
			ListItem item = obj as ListItem;
			return this.Tag.Equals(item.Tag);
		}

		public override int GetHashCode()
		{
			return base.GetHashCode();
		}
		#endregion
	}
}
