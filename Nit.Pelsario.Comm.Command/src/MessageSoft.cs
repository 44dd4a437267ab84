/*
 * Supplies the defaults for messages handled through IMessageSoft: IsValid rejects every pd,
 * Clone(byte[]) returns null, and FTFC turns FieldFT and FieldFC into a text key.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
    [Guid("9D3AC547-41FF-4efa-B59C-E3988AE5FBDC")]
    public class MessageSoft : Message, IMessageSoft, IMessage, IParse
    {
        [DispId(0x2d)]
        public string ToString()
        {
            return "MessageSoft";
        }

        [DispId(0x2e)]
        public bool IsValid(byte[] pd)
        {
            return false;
        }

        [DispId(0x2f)]
        public virtual IMessage Clone(byte[] pd)
        {
            return null;
        }

        [DispId(0x30)]
        public string FTFC()
        {
            // This joins the decimal text of FieldFT and of each FieldFC byte with no separator.
            // For example, FieldFT 0x7f with FieldFC {0x71} gives "127113". FieldFC must not be
            // null.
            string str = this.FieldFT.ToString();
            for (int i = 0; i < this.FieldFC.Length; i++)
            {
                str = str + this.FieldFC[i].ToString();
            }
            return str;
        }
    }
}
