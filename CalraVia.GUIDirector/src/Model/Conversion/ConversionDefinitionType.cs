/*
 * Names conversion definition formats; Undefined is -1 and the others count up from zero.
 */
namespace CalraVia.GUIDirector.Model.Conversion
{
    internal enum ConversionDefinitionType
    {
        Undefined = -1,
        Xml = 0,
        Txt = 1,
        Ini = 2
    }
}
