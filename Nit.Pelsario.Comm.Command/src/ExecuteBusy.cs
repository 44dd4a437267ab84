/*
 * Defines a fixed command message on the Busy base. The constructor sets FieldFT 0x7d, FieldFC
 * byte 10 and a one-byte zero FieldPD. Clone builds a new ExecuteBusy so that the header comes
 * from the constructor, then copies FieldPD and FieldINFO into fresh arrays.
 */
namespace Nit.Pelsario.Comm.Command
{
    using Nit.Pelsario.ByteArrayEditor;
    using System;
    using System.Runtime.InteropServices;

    [ClassInterface(ClassInterfaceType.AutoDual), Guid("247B7900-46D5-4f76-948E-C4B6A60220AC")]
    public class ExecuteBusy : Busy, IMessage, IParse
    {
        public ExecuteBusy()
        {
            // The Execute classes here use FieldFT 0x7d, where the Ask classes use 0x7e and the
            // Response classes use 0x7f.
            base.FieldFT = 0x7d;
            base.FieldFC = new byte[] { 10 };
            base.FieldPD = new byte[1];
        }

        [DispId(0x2d)]
        public string ToString()
        {
            return "ExecuteBusy";
        }

        [DispId(0x2e)]
        public IMessage Clone()
        {
            ExecuteBusy busy = new ExecuteBusy();
            byte[] buffer = null;
            if (this.FieldPD != null)
            {
                buffer = new byte[this.FieldPD.Length];
                for (int i = 0; i < this.FieldPD.Length; i++)
                {
                    buffer[i] = this.FieldPD[i];
                }
            }
            busy.FieldPD = buffer;
            byte[] buffer2 = null;
            if (this.FieldINFO != null)
            {
                buffer2 = new byte[this.FieldINFO.Length];
                for (int j = 0; j < this.FieldINFO.Length; j++)
                {
                    buffer2[j] = this.FieldINFO[j];
                }
            }
            busy.FieldINFO = buffer2;
            return busy;
        }
    }
}
