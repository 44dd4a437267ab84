/*
 * Holds one parameter of the model: its ids, the computed and localizer flags, and a sequence
 * number taken from a counter shared by all instances. GetContentDisplayedText asks
 * ParamsMgrConverter for the text shown in the grid and falls back to the raw Value when that text
 * is empty. Clone builds a new Parameter with a new Pid and the given Cid, then resets its value
 * to the content's default.
 */
using CalraVia.GalviVex.Managers;
using CalraVia.GalviVex.Parser;
using CalraVia.GalviVex.StaticGrid.Converter;
using CalraVia.Core.Misc;
using Config = VisualHint.SmartPropertyGrid;

namespace CalraVia.GalviVex.Model
{
	/// <summary>
	/// Classe contenente le informazioni di un singolo parametro
	/// </summary>
  class Parameter : ModelEntity
  {
    /// <summary>
    /// XMLConfParser fills a LangLocalizerPar value with the device language code, and converts a
    /// PackLocalizerPar value between pack id and GL when it reads and writes.
    /// </summary>
    internal enum Enum_LocalizerParType { NoLocalizerPar = 0, LangLocalizerPar = 1, PackLocalizerPar = 2 }
    public static readonly string LocUsageAttr = "localizationUsage";
    public static readonly string LocUsageValLang = "lang";
    public static readonly string LocUsageValPack = "pack";
    public const int TrackBarDefaultStep = 1;

    #region Private static member

    /// <summary>
    /// Shared by all instances. The first Parameter built gets Progr 1, the next gets 2, and so on.
    /// </summary>
    private static int _parameterCounter = 0;

    private static int GetNextID()
    {
      return _parameterCounter = _parameterCounter + 1;
    }

    #endregion

    #region Properties

    internal string Cid { get; set; }
    internal bool IsComputed { get; set; }
    internal ComputedInfo ComputedInfo { get; set; }
    internal string LinkedNodeId { get; set; }
    internal int Progr { get; set; }
    internal void SetProgr() { this.Progr = GetNextID(); }
    internal bool IsScNode { get; set; }
    internal Enum_LocalizerParType IsLocalizerParameter { get; set; }

    /// <summary>
    /// Metodo che restiusce il valore rappresentato correttamente nella gui
    /// </summary>
    /// <returns></returns>
    internal string GetContentDisplayedText()
    {
      ParamsMgrConverter converter = new ParamsMgrConverter();
      Config.PropertyTypeDescriptorContext context =
        new Config.PropertyTypeDescriptorContext(null, this, null, null);

      string result = converter.ConvertTo(context, null, this.Value, null).ToString();

      if (!string.IsNullOrEmpty(result))
        return result;

      return this.Value;
    }

    #endregion

    #region Constructors

    public Parameter()
    {
      // Each new Parameter, clones included, takes the next Progr number, so Progr is never
      // carried over from a source parameter.
      SetProgr();
      this.IsComputed = false;
      this.Cid = string.Empty;
      this.LinkedNodeId = string.Empty;
      this.IsScNode = false;
    }

    #endregion

    #region Internal methods

    internal Parameter Clone(IDGenerator pidGenerator, string cid)
    {
      // IsLocalizerParameter, LinkedNodeId and IsScNode are not set here, so the clone keeps the
      // constructor values for them. Value is not taken from the source either.
      Parameter p = new Parameter()
      {
        Pid = pidGenerator.GetNextId(this.Pid),
        Cid = cid,
        Content = this.Content.Clone(),
        ComputedInfo = ComputedInfo,
        Dir = this.Dir,
        IsComputed = this.IsComputed,
        Enabled = this.Enabled,
        Visible = this.Visible,
        Mandatory = this.Mandatory,
        Order = this.Order,
        DataSource = this.DataSource,
        FatherDataSource = this.FatherDataSource,
      };

      // The clone starts from the content's fixed default value, not the source's current value.
      // For Plugin content, PluginManager then sets the value on the clone.
      p.ResetToDefaultParameter();

      return p;
    }

    internal void ResetToDefaultParameter()
    {
      this.Value = this.Content.GetFixedDefaultValue();

      if (this.Content.Type == ModelEntityType.Plugin)
        PluginManager.SetPluginValue(this);
    }

    #endregion
  }
}
