/*
 * Declares an internal class that has no members.
 */
using System.Runtime.Serialization.Formatters.Binary;


namespace CalraVia.GUIMasterCommon
{
  internal class GuiMasterCommonUtils
  {
    
  }
}
