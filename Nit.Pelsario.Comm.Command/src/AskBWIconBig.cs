/*
 * Request frame with FieldFT 126, FieldFC 0x6E and a single zero FieldPD byte. It sets no
 * FieldINFO of its own. Clone rebuilds it through the default constructor and then copies the two
 * byte fields.
 */
namespace Nit.Pelsario.Comm.Command
{
  using System;
  using System.Runtime.InteropServices;
  using System.Runtime.CompilerServices;

  /// <summary>
  /// Summary description for AskBWIconBig.
  /// </summary>
  [Guid("ED088833-A7A5-4c8c-BE95-53BF5F331638")]
  [ClassInterface(ClassInterfaceType.AutoDual)]
  public class AskBWIconBig : BWIconBig, IMessage, IParse
  {
    public AskBWIconBig()
    {
      this.FieldFT = 126;
      this.FieldFC = new byte[1] {0x6E};
      this.FieldPD = new byte[1] {0x00};
    }

    [DispId(50)]
    override public String ToString()
    {
      return "AskBWIconBig";
    }

    [DispId(51)]
    override public IMessage Clone()
    {
      // The new instance starts with the constructor's FieldFT and FieldFC. FieldPD and FieldINFO
      // are then replaced by element-by-element copies, and assigning FieldINFO runs whatever
      // setter BWIconBig supplies for it.
      AskBWIconBig mc = new AskBWIconBig();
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
