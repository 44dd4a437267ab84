/*
 * Four-byte version response, with FieldFT 127, FieldFC 0x85 and FieldPD 0x04, and a Device byte
 * before Version, Release and Build. Assigning FieldINFO first runs ScsProcVersion's setter, which
 * reads bytes 0 to 2 as the three version fields. This class's setter then corrects them from
 * bytes 1 to 3 when four or more bytes arrive.
 */
namespace Nit.Pelsario.Comm.Command
{
  using System;
  using System.Runtime.InteropServices;
  using System.Runtime.CompilerServices;

  /// <summary>
  /// Summary description for ResponseScsProcVersionEx.
  /// </summary>
  [Guid("99F7D8C1-CED4-4729-84F7-856F67B4C70E")]
  [ClassInterface(ClassInterfaceType.AutoDual)]
  public class ResponseScsProcVersionEx : ScsProcVersion, IMessage, IParse
  {
    [DispId(50)]
    public Byte Device { get; set; }

    [DispId(51)]
    public override byte[] FieldINFO
    {
      get => base.FieldINFO;
      set
      {
        base.FieldINFO = value;
        if (value != null)
        {
          // A three-byte array therefore leaves Version, Release and Build taken from bytes 0 to
          // 2, and Device unchanged.
          if (value.Length >= 4)
          {
            Device = FieldINFO[0];
            Version = FieldINFO[1];
            Release = FieldINFO[2];
            Build = FieldINFO[3];
          }
        }
      }
    }

    public ResponseScsProcVersionEx()
    {
      this.FieldFT = 127;
      this.FieldFC = new byte[1] { 0x85 };
      this.FieldPD = new byte[1] { 0x04 };
      base.FieldINFO = new byte[4];
    }

    public ResponseScsProcVersionEx(byte device, byte version, byte release, byte build) : this()
    {
      this.Init(device, version, release, build);
    }

    //method to fill the class with the attribute passed
    [DispId(52)]
    public void Init(byte device, byte version, byte release, byte build)
    {
      this.FieldFC = new byte[1] { 0x85 };
      this.FieldPD = new byte[1] { 0x04 };
      // Writing base.FieldINFO runs only the three-byte decode, which puts device into Version.
      // The four assignments below set the intended values: device 3 with 1.4.12 gives {0x03,
      // 0x01, 0x04, 0x0C}.
      base.FieldINFO = new byte[4] { device, version, release, build };

      Device = device;
      Version = version;
      Release = release;
      Build = build;

    }

    [DispId(53)]
    public override string ToString()
    {
      return "ResponseScsProcVersionEx";
    }

    [DispId(54)]
    public override IMessage Clone()
    {
      ResponseScsProcVersionEx mc = new ResponseScsProcVersionEx();
      byte[] fArray = null;
      int i;
      if (this.FieldPD != null)
      {
        fArray = new byte[this.FieldPD.Length];
        for (i = 0; i < this.FieldPD.Length; i++)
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
      return (IMessage)mc;
    }
  }
}
