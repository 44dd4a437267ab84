/*
 * Response counterpart of the object-model frames, with FieldFT 127, FieldFC 0x80 and FieldPD
 * 0x03. FieldINFO holds the ModObj high byte, the low byte, then BrandLine. The value constructor
 * chains to the default constructor and then calls Init. Every FieldINFO assignment, including the
 * one in Clone, runs ObjectModel's decoding setter.
 */
namespace Nit.Pelsario.Comm.Command
{
  using System;
  using System.Runtime.InteropServices;
  using System.Runtime.CompilerServices;

  /// <summary>
  /// Summary description for ResponseObjectModel.
  /// </summary>
  [Guid("DCDCF30C-0D1E-47d1-87A7-78D510C0B74B")]
  [ClassInterface(ClassInterfaceType.AutoDual)]
  public class ResponseObjectModel : ObjectModel, IMessage, IParse
  {
    public ResponseObjectModel()
    {
      this.FieldFT = 127;   
      this.FieldFC = new byte[1] {0x80};
      this.FieldPD = new byte[1] {0x03};
      // The zeroed three-byte array passes through ObjectModel's setter, so a default instance
      // reports ModObj 0 and BrandLine 0.
      this.FieldINFO = new byte[3];
    }

    public ResponseObjectModel(ushort modObj, byte brandLine):this()
    { 
      this.Init((Int16) modObj, brandLine);
    }

    //method to fill the class with the attribute passed
    [DispId(50)]
    public void Init(Int16 modObj, Byte brandLine)
    {

      this.FieldFC = new byte[1] {0x80};
      this.FieldPD = new byte[1] {0x03};
      // Casting to ushort before shifting yields the same bytes as shifting the Int16: 0x8001
      // becomes {0x80, 0x01}.
      this.FieldINFO = new byte[3] { (byte)(((ushort)modObj) >> 8),
                                   (byte)((ushort)modObj),
                                   brandLine};

      ModObj = modObj;
      BrandLine = brandLine;

    }

    [DispId(51)]
    public override string ToString()
    {
      return "ResponseObjectModel";
    }

    [DispId(52)]
    override public IMessage Clone()
    {
      ResponseObjectModel mc = new ResponseObjectModel();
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
