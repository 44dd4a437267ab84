/*
 * Wraps the property grid used for editing parameters. It keeps two-way maps between the grid's
 * numeric property ids and string parameter or category ids, so callers can enable, hide, make
 * read-only, tag, relabel, bold or focus rows by parameter id. Mappings must be registered through
 * the Add methods, which take ids from NewId, before the parameter and category lookups can find
 * anything; unknown ids yield -1 or null. Grid events are passed on to two events, with the button
 * event translated back to a parameter id, and font styling is skipped when styling is turned off.
 */
using System.Collections.Generic;
using System;
using System.Windows.Forms;
using System.Drawing;
using VisualHint.SmartPropertyGrid;
using CalraVia.GUI.CommonComponents;
using CalraVia.GUI.CommonComponents.Grids;
using CalraVia.GUI.CommonComponents.Grids.PropertyGrids;
using CalraVia.GalviVex;
using CalraVia.GalviVex.Utility;


namespace CalraVia.GalviVex.Gui.StaticGrid.PropGrid
{
	/// <summary>
	/// Description of PGParametersManager.
	/// </summary>
	internal class PGParametersManager : BTPropertyGrid
	{
		
		#region FIELDS
		// event signature
		internal event PropertyButtonClickedCallback PropertyButtonIsClicked;
		/// <summary>
		/// Raised before the base handler runs in OnDisplayedValuesNeeded, with the same event
		/// arguments.
		/// </summary>
		internal event DisplayValuesNeededCallback DisplayValuesNeeded;
		#endregion
		
		#region PROPERTIES
		/// <summary>
		/// When false, SetPropertyFontBold and ResetAllPropertyFont return without touching any
		/// font.
		/// </summary>
		private readonly bool _applyStyle;
		private readonly bool _showHelp;
		/// <summary>
		/// PGUtil.SetPropertyImgList walks these ids and expects each of them to have a parameter
		/// mapping.
		/// </summary>
		internal List<int> IdList
		{ get; set; }

		/// <summary>
		/// Forward and reverse maps are written together only by AddPropertyParameterMapping, so
		/// each parameter id pairs with one property id.
		/// </summary>
		private Dictionary<int, string> _idPropertyIdParameterMapping = new Dictionary<int, string>();	
		private Dictionary<string, int> _idParameterIdPropertyMapping = new Dictionary<string, int>();	
		
		/// <summary>
		/// Category rows use the same paired layout but are kept apart from the parameter maps;
		/// GetFirstDisplayedParameterId checks parameters first and categories second.
		/// </summary>
		private Dictionary<int, string> _idPropertyIdCategoryMapping = new Dictionary<int, string>();	
		private Dictionary<string, int> _idCategoryIdPropertyMapping = new Dictionary<string, int>();	
		#endregion
		
		#region CONSTRUCTOR
		
		/// <summary>
		/// Help visibility is applied once here through SetCommentVisibility, while the styling
		/// flag is only stored for later checks.
		/// </summary>
		internal PGParametersManager(bool applyStyle, bool showHelp)
			
		{
			_showHelp = showHelp;
			_applyStyle = applyStyle;
			
			this.SetCommentVisibility(_showHelp);
			this.Font = CommonConstants.GraphicsComponentsFont;
			this.Tag = "propertyGrid";
			this.Dock = DockStyle.Fill;
			this.HighlightedTextColor = System.Drawing.Color.Black;
		}
		#endregion
		
		#region OVERRIDING
		
		#endregion
		
		#region METHODS
		
		
		internal void ResetTags()
		{
			base.ResetTag();
		}

		#region Mapping
		/// <summary>
		/// Takes the next id from NewId and records it in both directions. Returns false without
		/// changes if that property id is already mapped, and a repeated parameter id makes
		/// Dictionary.Add throw ArgumentException.
		/// </summary>
		internal bool AddPropertyParameterMapping(string idParameter)	
		{
			int idProperty = NewId();
			if (_idPropertyIdParameterMapping.ContainsKey(idProperty)) {
				return false;
			}
			
			_idPropertyIdParameterMapping.Add(idProperty, idParameter);
			_idParameterIdPropertyMapping.Add(idParameter, idProperty);
			
			return true;
		}
		
		/// <summary>
		/// Category counterpart of AddPropertyParameterMapping, with the same duplicate rules
		/// applied to category ids.
		/// </summary>
		internal bool AddPropertyCategoryMapping(string idCategory)	
		{
			int idProperty = NewId();
			if (_idPropertyIdCategoryMapping.ContainsKey(idProperty)) {
				return false;
			}
			_idPropertyIdCategoryMapping.Add(idProperty, idCategory);
			_idCategoryIdPropertyMapping.Add(idCategory, idProperty);
			
			return true;
		}

		internal string GetIdParameter(int idProperty)
		{
			if (_idPropertyIdParameterMapping.ContainsKey(idProperty)) {
				return _idPropertyIdParameterMapping[idProperty];
			}
			
			return null;
		}
		
		/// <summary>
		/// -1 signals an unknown parameter; SetPropertyTag and SetCategoryText test for a value
		/// &gt;= 0 before searching the grid.
		/// </summary>
		internal int GetIdPropertyFromParameter(string idParameter)
		{
			if (_idParameterIdPropertyMapping.ContainsKey(idParameter)) {
				return _idParameterIdPropertyMapping[idParameter];
			}
			
			return -1;
		}
		
		internal int GetIdPropertyFromCategory(string idCategory)
		{
			if (_idCategoryIdPropertyMapping.ContainsKey(idCategory)) {
				return _idCategoryIdPropertyMapping[idCategory];
			}
			
			return -1;
		}
		
		internal string GetIDCategory(int idProperty)
		{
			if (_idPropertyIdCategoryMapping.ContainsKey(idProperty)) {
				return _idPropertyIdCategoryMapping[idProperty];
			}
			
			return null;
		}

		#endregion

		internal void EnableProperty(string propertyId, bool v)
		{
			// propertyId holds the numeric property id as text, and Int32.Parse throws
			// FormatException on text such as "abc".
			PropertyEnumerator pEnum = this.FindProperty(Int32.Parse(propertyId));
			if (pEnum != null) {
				this.EnableProperty(pEnum, v);
			}
		}
		
		internal void SetPropertyTag(string parameterId, BTPropertyTag tag)
		{
			int idProperty = GetIdPropertyFromParameter(parameterId);
			if (idProperty >= 0) {
				PropertyEnumerator pEnum = this.FindProperty(idProperty);
				if (pEnum != null && pEnum.Property != null) {
					pEnum.Property.Tag = tag;
				}
			}
		}
		
		internal void SetCategoryText(string idCategory, string value)
		{
			int idProperty = GetIdPropertyFromCategory(idCategory);
			if (idProperty >= 0) {
				PropertyEnumerator pEnum = this.FindProperty(idProperty);
				if (pEnum != null && pEnum.Property != null) {
					pEnum.Property.DisplayName = value;
				}
			}
		}
		
		internal void EnablePropertyByParameter(string parameterId, bool v)
		{
			// An unknown parameter id passes -1 straight to FindProperty.
			PropertyEnumerator pEnum = this.FindProperty(GetIdPropertyFromParameter(parameterId));
			if (pEnum != null) {
				this.EnableProperty(pEnum, v);
			}
		}
		
		internal void ReadonlyProperty(string propId, bool v)
		{
			PropertyEnumerator pEnum = this.FindProperty(Int32.Parse(propId));
			if (pEnum != null) {
				pEnum.Property.Value.ReadOnly = v;
			}
		}
		
		internal void ReadonlyPropertyByParameter(string parameterId, bool v)
		{
			PropertyEnumerator pEnum = this.FindProperty(GetIdPropertyFromParameter(parameterId));
			if (pEnum != null) {
				pEnum.Property.Value.ReadOnly = v;
			}
		}
		
		internal void VisibleProperty(string propId, bool v)
		{
			PropertyEnumerator pEnum = this.FindProperty(Int32.Parse(propId));
			if (pEnum != null) {
				this.ShowProperty(pEnum, v);
			}
		}
		
		internal void VisiblePropertyByParameter(string parameterId, bool v)
		{
			PropertyEnumerator pEnum = this.FindProperty(GetIdPropertyFromParameter(parameterId));
			if (pEnum != null) {
				this.ShowProperty(pEnum, v);
			}
		}
		
		internal void SetPropertyFontBold(int idProperty, bool bold)
		{
			if (!_applyStyle) {
				return;
			}
			
			PropertyEnumerator pEnum = this.FindProperty(idProperty);
			if (pEnum != null) {
				System.Drawing.FontStyle fs = bold
					? System.Drawing.FontStyle.Bold
					: System.Drawing.FontStyle.Regular;
				// Builds a new Font from the current one with only the style replaced, for example
				// Regular to Bold, keeping family and size.
				pEnum.Property.Font = new System.Drawing.Font(pEnum.Property.Font, fs);
			}
		}
		
		internal void SetFocusOnProperty(string parameterId)
		{
			int idProperty = GetIdPropertyFromParameter(parameterId);
			PropertyEnumerator pEnum = this.FindProperty(idProperty);
			this.SelectAndFocusProperty(pEnum, true);
		}
		
		internal void SetCommentVisibility(bool commentVisible)
		{
			this.CommentsVisibility = commentVisible;
		}
		
		internal int GetFirstDisplayedPropertyId()
		{
			if (this.FirstDisplayedProperty != null && this.FirstDisplayedProperty.Property != null) {
				return this.FirstDisplayedProperty.Property.Id;
			}
			
			return -1;
		}
		
		internal string GetFirstDisplayedParameterId()
		{
			int idProperty = GetFirstDisplayedPropertyId();
			
			if (idProperty >= 0) {
				// Category rows have no parameter mapping, so the category id is tried next. The
				// result is null when no row is displayed or when neither map knows the id.
				string outputParameterId = GetIdParameter(idProperty);
				if (outputParameterId == null) {
					outputParameterId = GetIDCategory(idProperty);
				}
				return outputParameterId;
			} else {
				return null;
			}
		}
		
		internal void EnsurePropertyVisible(int propertyId)
		{
			// Negative ids, such as the -1 from GetFirstDisplayedPropertyId, are ignored;
			// otherwise the row scrolls into view by becoming the first displayed property.
			if (propertyId < 0) {
				return;
			}
			PropertyEnumerator pEnum = this.FindProperty(propertyId);
			if (pEnum != null) {
				this.FirstDisplayedProperty = pEnum;
			}
		}
		#endregion
		
		#region EVENT INVOKATION
		protected override void OnDisplayedValuesNeeded(DisplayedValuesNeededEventArgs e)
		{
			if (this.DisplayValuesNeeded != null) {
				this.DisplayValuesNeeded(e);
			}
			
			base.OnDisplayedValuesNeeded(e);
		}

		protected override void OnPropertyButtonClicked(PropertyButtonClickedEventArgs e)
		{
			// Translates the grid's property id back to a parameter id, which is null for rows not
			// registered as parameters, and passes both to subscribers.
			string idParam = GetIdParameter(e.PropertyEnum.Property.Id);
			if (this.PropertyButtonIsClicked != null) {
				this.PropertyButtonIsClicked(e, idParam);
			}
		}

		protected override void OnPropertyChanged(PropertyChangedEventArgs e)
		{
			Property property = e.PropertyEnum.Property;
			
			// Ritardo cambiamento del valore
			Model.Parameter param = (Model.Parameter)property.Value.TargetInstance;
			
			// TargetInstance must be a Model.Parameter, or the cast throws. Trackbars with a step
			// other than 1 get the step-aware base handling, with the parameter's current value,
			// before the ordinary OnPropertyChanged; a step of 1 goes straight to the ordinary
			// path.
			if (param.Content.Type == Model.ModelEntityType.TrackBar) {
				if ((param.Content as Model.TrackBarContent).TrackBarStep != 1) {
					base.OnPropertyChangedForTrackbar(e, (param.Content as Model.TrackBarContent).TrackBarStep, param.Value);
				}
			}
			base.OnPropertyChanged(e);
		}
		#endregion
		
		
		#region EVENTS HANDLE
		protected override void OnVisibleChanged(EventArgs e)
		{
			base.OnVisibleChanged(e);
			// The theme is reapplied after the base handler each time visibility changes.
			ThemeUtils.ApplyTheme(this);
		}
		#endregion
		
		#region INTERFACE IMPLEMENTATION
		
		#endregion
		
		#region INTERFACE EVENTS HANDLE
		#endregion
		
		#region EXTERNAL EVENTS HANDLE
		#endregion
		
		protected override void OnResize(EventArgs e)
		{
			base.OnResize(e);
			// Layout is reset on every resize: a comment area of 90 and labels taking .35 of the
			// width, for example 140 of a 400-pixel-wide grid.
			base.CommentsHeight = 90;
			base.DrawManager.Grid.LabelColumnWidthRatio = .35;
		}
		#region Themes
		internal void ResetAllPropertyFont()
		{
			if (!_applyStyle) {
				return;
			}
			
			// Resets every row in PropList to Regular style, which undoes SetPropertyFontBold.
			foreach (PropertyEnumerator pEnum in PropList) {
				if (pEnum != null) {
					pEnum.Property.Font = new Font(pEnum.Property.Font, System.Drawing.FontStyle.Regular);
				}
			}
		}
		#endregion
	}
}
