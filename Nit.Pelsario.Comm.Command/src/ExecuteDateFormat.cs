/*
 * Builds the command that sets a default date format: frame type 125, function code 0x67, PD 01
 * and a single INFO byte holding the format value, mirrored into the DefaultDateFormat property
 * inherited from DateFormat.
 */
using System;
using System.Runtime.InteropServices;

#pragma warning disable 1591

namespace Nit.Pelsario.Comm.Command
{
    [Guid("51075ECF-8017-4f31-97CD-69567A6ABA17")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class ExecuteDateFormat : DateFormat, IMessage, IParse
    {
        public ExecuteDateFormat() : base()
        {
            this.FieldFT = 125;
            this.FieldFC = new byte[] { 0x67 };
            this.FieldPD = new byte[] { 0x01 };
            // INFO starts as one zero byte, so its length agrees with PD 01 from the start.
            this.FieldINFO = new byte[1];
        }

        /// <summary>
        /// this() runs first, so FT, FC and PD are in place before Init sets the value.
        /// </summary>
        public ExecuteDateFormat(byte defaultDateFormat)
            : this()
        {
            this.Init(defaultDateFormat);
        }

        /// <summary>
        /// INFO is always exactly one byte, which keeps PD 01 accurate. DefaultDateFormat is set
        /// explicitly alongside it.
        /// </summary>
        [DispId(50)]
        new public void Init(byte defaultDateFormat)
        {
            this.FieldINFO = new byte[] { defaultDateFormat };
            this.DefaultDateFormat = defaultDateFormat;
        }

        [DispId(51)]
        new public string ToString()
        {
            return "ExecuteDateFormat";
        }

        /// <summary>
        /// Clone assigns only PD and INFO, copied into new arrays; FT and FC come from the default
        /// constructor of the new instance.
        /// </summary>
        [DispId(52)]
        new public IMessage Clone()
        {
            ExecuteDateFormat m = new ExecuteDateFormat();
            byte[] barray = null;
            if (this.FieldPD != null)
            {
                barray = new byte[this.FieldPD.Length];
                for (int i = 0; i < this.FieldPD.Length; i++)
                {
                    barray[i] = this.FieldPD[i];
                }
            }
            m.FieldPD = barray;
            barray = null;
            if (this.FieldINFO != null)
            {
                barray = new byte[this.FieldINFO.Length];
                for (int i = 0; i < this.FieldINFO.Length; i++)
                {
                    barray[i] = this.FieldINFO[i];
                }
            }
            m.FieldINFO = barray;
            return m;
        }
    }
}
