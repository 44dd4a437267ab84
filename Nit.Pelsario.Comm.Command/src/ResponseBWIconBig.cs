/*
 * Builds and decodes an icon-bitmap frame with FieldFT 127 and FieldFC 0x6E. Init lays out
 * FieldINFO as a big-endian index, width and height, then the raw bitmap bytes. It also places the
 * size computed from the dimensions in the last two FieldPD bytes. Every FieldINFO assignment of
 * six or more bytes, including Clone's, decodes the header and bitmap back into
 * IconProgressiveIndex, WidthPixel, HeightPixel and BitmapArray.
 */
namespace Nit.Pelsario.Comm.Command
{
  using System;
  using System.Runtime.InteropServices;
  using System.Runtime.CompilerServices;
  using Nit.Pelsario.ByteArrayEditor;

  /// <summary>
  /// Summary description for ResponseBWIconBig.
  /// </summary>
  [Guid("616498E9-EE3F-4087-8EBA-B1AF0A97DA00")]
  [ClassInterface(ClassInterfaceType.AutoDual)]
  public class ResponseBWIconBig : BWIconBig, IMessage, IParse
  {
    public ResponseBWIconBig()
    {
      this.FieldFT = 127;
      this.FieldFC = new byte[1] {0x6E};
      this.FieldPD = new byte[3] {0x05, 0x00, 0x00};
    }
    //constructor with params
    public ResponseBWIconBig(ushort iconProgressiveIndex, ushort widthPixel, ushort heightPixel, byte[] bitmapArray)
    {
      // Init, not a default-constructor chain, supplies FieldFT, FieldFC and FieldPD here.
      this.Init((Int16) iconProgressiveIndex, (Int16)widthPixel, (Int16)heightPixel, ref bitmapArray);
    }

    //method to fill the class with the attribute passed
    [DispId(50)]
    public void Init(Int16 iconProgressiveIndex, Int16 widthPixel, Int16 heightPixel, ref byte[] bitmapArray)
    {
      // One bit per pixel, rounded up to bytes, plus the six header bytes. For 16 by 16 pixels:
      // 256 % 8 is 0, so 256 / 8 + 6 = 38. For 5 by 5 pixels: 25 / 8 + 1 + 6 = 10.
      Int64 pddDim = 0;
  
      //calc the pddDim
      if ((Int64)widthPixel*(Int64)heightPixel % 8 == 0)
  	  {
        pddDim = (Int64) ((Int64)widthPixel*(Int64)heightPixel)/8+6;
  	  }
  	  else
  	  {
  	    pddDim = (Int64) ((Int64)widthPixel*(Int64)heightPixel)/8+1+6;
  	  }

      Int64 bitmapDim = 0;
      // A null bitmap leaves only the six header bytes in FieldINFO, while FieldPD still reports
      // the size implied by width and height.
      if(bitmapArray != null)
      {
        bitmapDim = bitmapArray.Length;
      }

      FieldFT = 127;
      FieldFC = new byte[1] {0x6E};
      // The size is truncated to its low 16 bits, high byte first: 38 gives {0x05, 0x00, 0x26}.
      FieldPD = new byte[3] {0x05, (byte)(pddDim >> 8), (byte)pddDim};

      byte[] fArray = new byte[6+bitmapDim];
      fArray[0] = (byte) (((ushort)iconProgressiveIndex) >> 8);
      fArray[1] = (byte) ((ushort)iconProgressiveIndex);
      fArray[2] = (byte) (((ushort)widthPixel) >> 8);
      fArray[3] = (byte) ((ushort)widthPixel);
      fArray[4] = (byte) (((ushort)heightPixel) >> 8);
      fArray[5] = (byte) ((ushort)heightPixel);
      for (int i=0;i<bitmapDim;i++)
      {
        fArray[6+i] = bitmapArray[i];
      }
      // Writing the base property avoids this class's decoding setter, which is why the four
      // properties are assigned explicitly. BitmapArray holds the caller's array reference.
      base.FieldINFO = fArray;

      IconProgressiveIndex = iconProgressiveIndex;
      WidthPixel = widthPixel;
      HeightPixel = heightPixel;
      BitmapArray = bitmapArray;

    }

    [DispId(51)]
    override public byte[] FieldINFO
    { 
      get
      {
        return base.FieldINFO; 
      }
      set 
      { 
        base.FieldINFO = value;
        
        if(value != null)
        {
          if (value.Length >= 6)
          {       
            // The bytes are swapped because BitConverter reads host order. On little-endian hosts,
            // wire bytes 0x00, 0x10 then decode to 16. Arrays shorter than six bytes are stored
            // without decoding, and exactly six bytes give an empty BitmapArray.
            byte[] iPrgInd_temp = new byte[2];
            int index = 0;
            iPrgInd_temp[1] = FieldINFO[index];
            index++;
            iPrgInd_temp[0] = FieldINFO[index];
            IconProgressiveIndex = (Int16) BitConverter.ToUInt16 (iPrgInd_temp, 0);
            index++;

            byte[] wPix_temp = new byte[2];
            wPix_temp[1] = FieldINFO[index];
            index++;
            wPix_temp[0] = FieldINFO[index];
            WidthPixel = (Int16) BitConverter.ToUInt16 (wPix_temp, 0);
            index++;

            byte[] hPix_temp = new byte[2];
            hPix_temp[1] = FieldINFO[index];
            index++;
            hPix_temp[0] = FieldINFO[index];
            HeightPixel = (Int16) BitConverter.ToUInt16 (hPix_temp, 0);
            index++;

            BitmapArray = new byte[FieldINFO.Length - 6];
            for (int i=6; i<FieldINFO.Length; i++)
            {
              BitmapArray[i-6] = FieldINFO[i];
            }

          }
        }
      }
    }

    [DispId(52)]
    public override string ToString()
    {
      return "ResponseBWIconBig";
    }

    [DispId(53)]
    override public IMessage Clone()
    {
      ResponseBWIconBig mc = new ResponseBWIconBig();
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
