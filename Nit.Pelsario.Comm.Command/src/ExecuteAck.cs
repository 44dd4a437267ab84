/*
 * Acknowledgement frame built with FieldFT 125, FieldFC 0x01, a single zero FieldPD byte and no
 * FieldINFO. Clone makes a new ExecuteAck and copies FieldPD and FieldINFO byte by byte, so the
 * copy shares no arrays with the source.
 */
namespace Nit.Pelsario.Comm.Command
{
  using System;
  using System.Runtime.InteropServices;
  using System.Runtime.CompilerServices;

  /// <summary>
  /// Summary description for ExecuteAck.
  /// </summary>
  [Guid("0BCEF91E-C79E-4778-9208-07DABEEF0A5D")]
  [ClassInterface(ClassInterfaceType.AutoDual)]
  public class ExecuteAck : Ack, IMessage, IParse
  {
    public ExecuteAck()
    {
      this.FieldFT = 125;
      this.FieldFC = new byte[1] {0x01};
      this.FieldPD = new byte[1] {0x00};
    }

    [DispId(50)]
    public override string ToString()
    {
      return "ExecuteAck";
    }

    [DispId(51)]
    override public IMessage Clone()
    {
      // A null FieldPD or FieldINFO on the source stays null on the copy rather than becoming an
      // empty array.
      ExecuteAck mc = new ExecuteAck();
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
