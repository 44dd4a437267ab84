/*
 * Response frame with FieldFT 127, FieldFC 0x85 and FieldPD 0x03, whose three FieldINFO bytes are
 * Version, Release and Build in that order. The default constructor seeds a zeroed FieldINFO, and
 * the value constructor chains to it and then calls Init. Clone copies FieldPD and FieldINFO into
 * a fresh instance whose ScsProcVersion setter re-derives the three properties.
 */
namespace Nit.Pelsario.Comm.Command
{
  using System;
  using System.Runtime.InteropServices;
  using System.Runtime.CompilerServices;

  /// <summary>
  /// Summary description for ResponseScsProcVersion.
  /// </summary>
  [Guid("C809F562-DA48-498e-8BA9-EDC1C04C7EF7")]
  [ClassInterface(ClassInterfaceType.AutoDual)]
  public class ResponseScsProcVersion : ScsProcVersion, IMessage, IParse
  {
    public ResponseScsProcVersion()
    {
      this.FieldFT = 127;   
      this.FieldFC = new byte[1] {0x85};
      this.FieldPD = new byte[1] {0x03};
      this.FieldINFO = new byte[3];
    }

    public ResponseScsProcVersion(byte version, byte release, byte build):this()
    {
      this.Init(version, release, build);
    }

    //method to fill the class with the attribute passed
    [DispId(50)]
    public void Init(byte version, byte release, byte build)
    {
      this.FieldFC = new byte[1] { 0x85 };
      this.FieldPD = new byte[1] { 0x03 };
      // Version 1, release 4 and build 12 give FieldINFO {0x01, 0x04, 0x0C}. The setter already
      // decodes these, and the assignments below store the same values.
      this.FieldINFO = new byte[3] { version, release, build };

      Version = version;
      Release = release;
      Build = build;

    }

    [DispId(51)]
    public override string ToString()
    {
      return "ResponseScsProcVersion";
    }

    [DispId(52)]
    override public IMessage Clone()
    {
      ResponseScsProcVersion mc = new ResponseScsProcVersion();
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
