/*
 * Acknowledgement frame that shares FieldFT 125 and FieldFC 0x01 with ExecuteAck. It differs only
 * in FieldPD 0x01 and a one-byte FieldINFO of 0x01. Clone rebuilds it from the default constructor
 * and then overwrites FieldPD and FieldINFO with copies of this instance's arrays.
 */
namespace Nit.Pelsario.Comm.Command
{
  using System;
  using System.Runtime.InteropServices;
  using System.Runtime.CompilerServices;

  /// <summary>
  /// Summary description for ExecuteAckCont.
  /// </summary>
  [Guid("465452E9-5B45-4690-A64F-65203B888870")]
  [ClassInterface(ClassInterfaceType.AutoDual)]
  public class ExecuteAckCont : Ack, IMessage, IParse
  {
    public ExecuteAckCont()
    {
      this.FieldFT = 125;
      this.FieldFC = new byte[1] {0x01};
      this.FieldPD = new byte[1] {0x01};
      this.FieldINFO = new byte[1] {0x01};
    }

    [DispId(50)]
    public override string ToString()
    {
      return "ExecuteAckCont";
    }

    [DispId(51)]
    override public IMessage Clone()
    {
      // If this instance's FieldINFO was set to null, the copy's default one-byte FieldINFO is
      // replaced by null as well.
      ExecuteAckCont mc = new ExecuteAckCont();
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
