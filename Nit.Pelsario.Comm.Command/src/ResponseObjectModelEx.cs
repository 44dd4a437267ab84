/*
 * Four-byte variant of the object-model response, with FieldFT 127, FieldFC 0x80 and FieldPD 0x04,
 * and a Device byte ahead of ModObj and BrandLine. Its FieldINFO setter first lets ObjectModel
 * decode the array with the three-byte layout. Then, for four or more bytes, it overwrites Device,
 * ModObj and BrandLine from the shifted positions.
 */
namespace Nit.Pelsario.Comm.Command
{
  using System;
  using System.Runtime.InteropServices;
  using System.Runtime.CompilerServices;

  /// <summary>
  /// Summary description for ResponseObjectModelEx.
  /// </summary>
  [Guid("C7F7CBE7-5917-4b5a-AA41-2E808BD2E189")]
  [ClassInterface(ClassInterfaceType.AutoDual)]
  public class ResponseObjectModelEx : ObjectModel, IMessage, IParse
  {
    [DispId(50)]
    public Byte Device { get; internal set; }

    [DispId(51)]
    public override byte[] FieldINFO 
    { 
      get => base.FieldINFO;
      set 
      { 
        // For a three-byte array only ObjectModel's decoding applies: ModObj comes from bytes 0
        // and 1, BrandLine from byte 2, and Device keeps its old value.
        base.FieldINFO = value;
        
        if(value != null)
        {
          if (value.Length >= 4)
          {       
            Device = FieldINFO[0];
            byte[] modObj_tmp = new byte[2];
            modObj_tmp[1] = FieldINFO[1];
            modObj_tmp[0] = FieldINFO[2];
            ModObj = BitConverter.ToInt16(modObj_tmp, 0);
            BrandLine = FieldINFO[3];
          }
        }
      } 
    }
    
    public ResponseObjectModelEx()
    {
      this.FieldFT = 127;   
      this.FieldFC = new byte[1] {0x80};
      this.FieldPD = new byte[1] {0x04};
      base.FieldINFO = new byte[4];
    }

    public ResponseObjectModelEx(byte device, ushort modObj, byte brandLine):this()
    { 
      this.Init(device, (Int16) modObj, brandLine);
    }

    //method to fill the class with the attribute passed
    [DispId(52)]
    public void Init(byte device, Int16 modObj, Byte brandLine)
    {

      this.FieldFC = new byte[1] {0x80};
      this.FieldPD = new byte[1] {0x04};
      // This assignment runs ObjectModel's three-byte decode, not this class's, so ModObj is
      // briefly taken from device and the high byte. The explicit assignments below make Device,
      // ModObj and BrandLine correct: device 2, modObj 0x0102 and brandLine 9 give {0x02, 0x01,
      // 0x02, 0x09}.
      base.FieldINFO = new byte[4] { device,
                                     (byte)(modObj >> 8),
                                     (byte)modObj,
                                     brandLine};

      Device = device;
      ModObj = modObj;
      BrandLine = brandLine;

    }

    [DispId(53)]
    public override string ToString()
    {
      return "ResponseObjectModelEx";
    }

    [DispId(54)]
    override public IMessage Clone()
    {
      ResponseObjectModelEx mc = new ResponseObjectModelEx();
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
