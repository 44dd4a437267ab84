/*
 * Base for the object-model frames. Its FieldINFO setter keeps ModObj and BrandLine in step with
 * FieldINFO, reading ModObj big-endian from bytes 0 and 1 and BrandLine from byte 2. Derived
 * classes set the frame bytes; ObjectModel sets none itself, so a plain instance or its clone
 * carries whatever Message starts with.
 */
namespace Nit.Pelsario.Comm.Command
{
  using System;
  using System.Runtime.InteropServices;
  using System.Runtime.CompilerServices;


  /// <summary>
  /// Summary description for ObjectModel.
  /// </summary>
  [Guid("3ECFAA82-D8F2-4a9b-9463-10EC9F0755CD")]
  public class ObjectModel : Message, IMessage, IParse
  {
    public ObjectModel()
    {
    }

    [DispId(40)]
    public Int16 ModObj { get; internal set; }

    [DispId(41)]
    public Byte BrandLine { get; internal set; }

    [DispId(42)]
    public override byte[] FieldINFO { get => base.FieldINFO;
      set
      {
        base.FieldINFO = value;
        if(value != null)
        {
          if (value.Length >= 3)
          {       
            // The bytes 0x01, 0x02 are swapped to {0x02, 0x01}, so BitConverter, reading host
            // order on little-endian hosts, returns 258. Because the result is signed, 0xFF, 0xFE
            // gives -2.
            byte[] modObj_tmp = new byte[2];
            modObj_tmp[1] = FieldINFO[0];
            modObj_tmp[0] = FieldINFO[1];
            ModObj = BitConverter.ToInt16(modObj_tmp, 0);
            BrandLine = FieldINFO[2];
          }
        }
      } }

    [DispId(43)]
    public override string ToString()
    {
      return "ObjectModel";
    }

    [DispId(44)]
    public override IMessage Clone()
    {
      ObjectModel mc = new ObjectModel();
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
