/*
 * Serves as the base for ExecuteBusy and adds no fields or payload decoding of its own. Clone
 * makes a new Busy and copies FieldPD and FieldINFO into fresh arrays, keeping a null array as
 * null. FieldFT and FieldFC are not copied from this instance.
 */
namespace Nit.Pelsario.Comm.Command
{
    using Nit.Pelsario.ByteArrayEditor;
    using System;
    using System.Runtime.InteropServices;

    [Guid("4C192BB8-F7FF-4e4f-9BEA-1E06D3B4725A")]
    public class Busy : Message, IMessage, IParse
    {
        [DispId(0x29)]
        public string ToString()
        {
            return "Busy";
        }

        [DispId(0x2a)]
        public IMessage Clone()
        {
            Busy busy = new Busy();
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
            // The element-by-element copy means later edits to the original's arrays do not reach
            // the clone.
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
