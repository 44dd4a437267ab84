/*
 * Request frame with FieldFT 126, FieldFC 0x85 and a single zero FieldPD byte, and no FieldINFO.
 * Clone recreates it through the default constructor and then copies FieldPD and FieldINFO into
 * fresh arrays.
 */
namespace Nit.Pelsario.Comm.Command
{
  using System;
  using System.Runtime.InteropServices;
  using System.Runtime.CompilerServices;

  /// <summary>
  /// Summary description for AskScsProcVersion.
  /// </summary>
  [Guid("79D85962-2128-424e-9637-73A5827C6EE4")]
  [ClassInterface(ClassInterfaceType.AutoDual)]
  public class AskScsProcVersion : ScsProcVersion, IMessage, IParse
  {
    public AskScsProcVersion()
    {
      this.FieldFT = 126;
      this.FieldFC = new byte[1] {0x85};
      this.FieldPD = new byte[1] {0x00};
    }

    [DispId(50)]
    public override String ToString()
    {
      return "AskScsProcVersion";
    }

    [DispId(51)]
    override public IMessage Clone()
    {
      // The copied FieldINFO is assigned through ScsProcVersion's setter. If it holds three or
      // more bytes, the clone's Version, Release and Build are read from its first three bytes. A
      // null or shorter array is only stored.
      AskScsProcVersion mc = new AskScsProcVersion();
      byte[] fArray = null;
      int i;
      if(this.FieldPD != null)
      {
        fArray = new byte[this.FieldPD.Length];
        for(i=0; i<this.FieldPD.Length; i++)
        {
          fArray[i] = this.FieldPD[i];
        }
      }
      mc.FieldPD = fArray;
      fArray = null;
      if (this.FieldINFO != null)
      {
        fArray = new byte[this.FieldINFO.Length];
        for (int j = 0; j < this.FieldINFO.Length; j++)
        {
          fArray[j] = this.FieldINFO[j];
        }
      }
      mc.FieldINFO = fArray;
      return (IMessage) mc;
    }
  }
}
