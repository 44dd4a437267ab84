/*
 * Base acknowledgement message. Clone gives the copy its own FieldPD and FieldINFO arrays, so
 * changing the copy's bytes leaves the original untouched.
 */
namespace Nit.Pelsario.Comm.Command
{
  using System;
  using System.Runtime.InteropServices;
  using System.Runtime.CompilerServices;

  /// <summary>
  /// Summary description for Ack.
  /// </summary>
  [Guid("3A31E417-72E7-48dd-9300-816B75FBA0C4")]
  public class Ack : Message, IMessage, IParse
  {
    [DispId(40)]
    override public String ToString()
    {
      return "Ack";
    }

    [DispId(41)]
    override public IMessage Clone()
    {
      // Only FieldPD and FieldINFO are carried over. FieldFT and FieldFC are whatever a new
      // instance gets when it is constructed, and a null array stays null in the copy.
      Ack mc = new Ack();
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
