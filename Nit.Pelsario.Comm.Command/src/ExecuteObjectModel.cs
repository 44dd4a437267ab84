/*
 * Frame with FieldFT 125, FieldFC 0x80 and FieldPD 0x03, whose three FieldINFO bytes hold ModObj
 * big-endian followed by BrandLine. Init encodes the two values. The inherited ObjectModel setter
 * decodes them back whenever FieldINFO is assigned, including when Clone copies the array.
 */
namespace Nit.Pelsario.Comm.Command
{
  using System;
  using System.Runtime.InteropServices;
  using System.Runtime.CompilerServices;

  /// <summary>
  /// Summary description for ExecuteObjectModel.
  /// </summary>
  [ClassInterface(ClassInterfaceType.AutoDual)]
  [Guid("6E6C4563-2C19-4447-81EB-4C1E8FEDF4B7")]
  public class ExecuteObjectModel : ObjectModel, IMessage, IParse
  {
    public ExecuteObjectModel()
    {
      this.FieldFT = 125;
      this.FieldFC = new byte[1] {0x80};
      this.FieldPD = new byte[1] {0x03};
      // This all-zero array goes through the ObjectModel setter, so it also sets ModObj and
      // BrandLine to 0.
      this.FieldINFO = new byte[3];
    }

    public ExecuteObjectModel(ushort modObj, byte brandLine):this()
    { 
      this.Init((Int16) modObj, brandLine);
    }

    //method to fill the class with the attribute passed
    [DispId(50)]
    public void Init(Int16 modObj, Byte brandLine)
    {
      this.FieldFC = new byte[1] {0x80};
      this.FieldPD = new byte[1] {0x03};
      // A modObj of 0x1234 with brandLine 7 becomes {0x12, 0x34, 0x07}. Init leaves FieldFT as it
      // is.
      this.FieldINFO = new byte[3] {(byte)(modObj >> 8),
                                    (byte)modObj,
                                    brandLine};

      ModObj = modObj;
      BrandLine = brandLine;

    }


    [DispId(51)]
    public override string ToString()
    {
      return "ExecuteObjectModel";
    }

    [DispId(52)]
    override public IMessage Clone()
    {
      ExecuteObjectModel mc = new ExecuteObjectModel();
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
