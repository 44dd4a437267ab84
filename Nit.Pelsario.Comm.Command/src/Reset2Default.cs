/*
 * Defines reset-to-default messages. A base type supplies only a name and a copying Clone. Two
 * execute forms use frame type 0x7D and frame code 0x05 and differ in their fixed parameter and
 * information bytes. Nothing here parses or builds fields from arguments; each variant's bytes are
 * set once in its constructor.
 */
using System;
using Nit.Pelsario.Comm.Character;
using Nit.Pelsario.Comm;
using System.Runtime.InteropServices;


namespace Nit.Pelsario.Comm.Command
{
    /// <summary>
    /// Base type with no constructor of its own, so its frame fields are whatever Message sets up.
    /// Clone copies only FieldPD and FieldINFO.
    /// </summary>
    [Guid("CEB15ECF-8E70-4d7f-8C8C-3F064F6C4DC7")]  
    public class Reset2Default : Message, IMessage, IParse
    {
        [System.Runtime.InteropServices.DispId(40)]
        new public string ToString()
        {
            return "Reset2Default";
        }
        /// <summary>
        /// Null fields stay null in the copy. Non-null ones are copied element by element, so the
        /// clone shares no arrays with the original.
        /// </summary>
        [System.Runtime.InteropServices.DispId(41)]
        new public IMessage Clone()
        {
            Reset2Default msg = new Reset2Default();
            byte[] tempArr = null;
            if (this.FieldPD != null)
            {
                tempArr = new byte[this.FieldPD.Length];
                for (int i = 0; i < this.FieldPD.Length; i++)
                {
                    tempArr[i] = this.FieldPD[i];
                }
            }
            msg.FieldPD = tempArr;
            tempArr = null;
            if (this.FieldINFO != null)
            {
                tempArr = new byte[this.FieldINFO.Length];
                for (int i = 0; i < this.FieldINFO.Length; i++)
                {
                    tempArr[i] = this.FieldINFO[i];
                }
            }
            msg.FieldINFO = tempArr;
            return msg;
        }
    }
    [ClassInterface(ClassInterfaceType.AutoDual)]
	[Guid("D7DE3337-83F9-44d8-A35A-6BBF9C0FFAF5")]  
    public class ExecuteReset2Default : Reset2Default, IMessage, IParse
    {
        /// <summary>
        /// FieldPD is a single 0x00 and FieldINFO is left unset, so Clone copies it as null.
        /// </summary>
        public ExecuteReset2Default()
        {
            FieldFT = 0x7D;
            FieldFC = new byte[] { 0x05 };
            FieldPD = new byte[] { 0x00 };
        }
        [System.Runtime.InteropServices.DispId(50)]
        new public string ToString()
        {
            return "ExecuteReset2Default";
        }
        [System.Runtime.InteropServices.DispId(51)]
        new public IMessage Clone()
        {
            ExecuteReset2Default msg = new ExecuteReset2Default();
            byte[] tempArr = null;
            if (this.FieldPD != null)
            {
                tempArr = new byte[this.FieldPD.Length];
                for (int i = 0; i < this.FieldPD.Length; i++)
                {
                    tempArr[i] = this.FieldPD[i];
                }
            }
            msg.FieldPD = tempArr;
            tempArr = null;
            if (this.FieldINFO != null)
            {
                tempArr = new byte[this.FieldINFO.Length];
                for (int i = 0; i < this.FieldINFO.Length; i++)
                {
                    tempArr[i] = this.FieldINFO[i];
                }
            }
            msg.FieldINFO = tempArr;
            return msg;
        }
    }
    [ClassInterface(ClassInterfaceType.AutoDual)]
	[Guid("418E6521-5161-4001-BEE1-46F97CE81736")]  
    public class ExecuteReset2DefaultEx : Reset2Default, IMessage, IParse
    {
        /// <summary>
        /// Differs from ExecuteReset2Default only by FieldPD 0x01 followed by a one-byte FieldINFO
        /// of 0x00.
        /// </summary>
        public ExecuteReset2DefaultEx()
        {
            FieldFT = 0x7D;
            FieldFC = new byte[] { 0x05 };
            FieldPD = new byte[] { 0x01 };
            FieldINFO = new byte[] { 0x00 };
        }
        [System.Runtime.InteropServices.DispId(50)]
        new public string ToString()
        {
            return "ExecuteReset2DefaultEx";
        }
        /// <summary>
        /// The new instance's constructor sets the fixed bytes first, and the copied arrays then
        /// replace them, so the result matches the original's current bytes.
        /// </summary>
        [System.Runtime.InteropServices.DispId(51)]
        new public IMessage Clone()
        {
            ExecuteReset2DefaultEx msg = new ExecuteReset2DefaultEx();
            byte[] tempArr = null;
            if (this.FieldPD != null)
            {
                tempArr = new byte[this.FieldPD.Length];
                for (int i = 0; i < this.FieldPD.Length; i++)
                {
                    tempArr[i] = this.FieldPD[i];
                }
            }
            msg.FieldPD = tempArr;
            tempArr = null;
            if (this.FieldINFO != null)
            {
                tempArr = new byte[this.FieldINFO.Length];
                for (int i = 0; i < this.FieldINFO.Length; i++)
                {
                    tempArr[i] = this.FieldINFO[i];
                }
            }
            msg.FieldINFO = tempArr;
            return msg;
        }
    }
}
