/*
 * Base for the version frames. It keeps Version, Release and Build in step with FieldINFO by
 * copying them from bytes 0, 1 and 2 whenever an array of three or more bytes is assigned. It sets
 * no frame bytes of its own. Clone makes a new ScsProcVersion, copies FieldPD and FieldINFO, and
 * relies on the setter to restore the three properties in the copy.
 */
namespace Nit.Pelsario.Comm.Command
{
  using System;
  using System.Runtime.InteropServices;
  using System.Runtime.CompilerServices;

  /// <summary>
  /// Summary description for ScsProcVersion.
  /// </summary>
  [Guid("9DB3DABD-1798-4e5d-8C97-C2B93EF77693")]
  public class ScsProcVersion : Message, IMessage, IParse
  {
    public ScsProcVersion()
    {
    }

    [DispId(40)]
    public Byte Version { get; internal set; }

    [DispId(41)]
    public Byte Release { get; internal set; }

    [DispId(42)]
    public Byte Build { get; internal set; }

    [DispId(43)]
    public override byte[] FieldINFO { get => base.FieldINFO;
      set
      {
        // The array is kept even when it is null or shorter than three bytes, and in that case the
        // previous Version, Release and Build remain.
        base.FieldINFO = value;
        if(value != null)
        {
          if (value.Length >= 3)
          {       
            Version = FieldINFO[0];
            Release = FieldINFO[1];
            Build = FieldINFO[2];
          }
        }
      } }

    [DispId(44)]
    public override string ToString()
    {
      return "ScsProcVersion";
    }

    [DispId(45)]
    public override IMessage Clone()
    {
      ScsProcVersion mc = new ScsProcVersion();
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
