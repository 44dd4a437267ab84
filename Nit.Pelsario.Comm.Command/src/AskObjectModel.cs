/*
 * Request frame with FieldFT 126, FieldFC 0x80 and one zero FieldPD byte. It sets no FieldINFO.
 * Clone recreates it through the default constructor and copies FieldPD and FieldINFO into new
 * arrays.
 */
namespace Nit.Pelsario.Comm.Command
{
  using System;
  using System.Runtime.InteropServices;
  using System.Runtime.CompilerServices;

  /// <summary>
  /// Summary description for AskObjectModel.
  /// </summary>
  [Guid("11605681-1177-4d47-A4AC-3DCDBD50546B")]
  [ClassInterface(ClassInterfaceType.AutoDual)]
  public class AskObjectModel : ObjectModel, IMessage, IParse
  {
    public AskObjectModel()
    {
      this.FieldFT = 126;
      this.FieldFC = new byte[1] {0x80};
      this.FieldPD = new byte[1] {0x00};
    }

    [DispId(50)]
    public override string ToString()
    {
      return "AskObjectModel";
    }

    [DispId(51)]
    override public IMessage Clone()
    {
      // Assigning the copied FieldINFO goes through ObjectModel's setter. A copy holding three or
      // more bytes therefore also gets ModObj and BrandLine decoded from them. A null or shorter
      // array is stored without decoding.
      AskObjectModel mc = new AskObjectModel();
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
