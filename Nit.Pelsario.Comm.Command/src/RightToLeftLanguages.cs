/*
 * Builds right-to-left-language messages whose FieldINFO holds a list of group codes kept in
 * ProgrInsideGroupCode. Init_1 to Init_4 fill that array and call UpdateFieldINFO. UpdateFieldINFO
 * copies the array into FieldINFO, or sets FieldINFO to null when FieldFT is the ask code, and
 * then calls CalculateFCS. The header must therefore be set before any Init_ call, which the
 * Response and Execute constructors do. Assigning FieldINFO from outside copies it back into
 * ProgrInsideGroupCode. Most Clones use a copy constructor; the ask type returns a fresh request.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
    [System.Runtime.InteropServices.Guid("1BFD95BA-8737-4340-B6ED-050CF784F5CA")]
    public class RightToLeftLanguages : Message, IMessage, IParse
    {
        /// <summary>
        /// Public field rather than a property. It is the source for UpdateFieldINFO and is rebuilt
        /// from FieldINFO by the setter below.
        /// </summary>
        [DispId(40)]
        public byte[] ProgrInsideGroupCode;
        
        [DispId(49)]
        override public byte[] FieldINFO
        {
            get
            {
                return base.FieldINFO;
            }
            set
            {
                base.FieldINFO = value;
                // Arrays shorter than the minimum-length constant are stored but leave
                // ProgrInsideGroupCode unchanged. Longer ones are copied whole into a new array,
                // so the code array takes FieldINFO's length.
                if (value != null && value.Length >= Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_ASK_RIGHTTOLEFT_MIN_BYTE)
                {
                    ProgrInsideGroupCode = new byte[value.Length];
                    for (int n = 0; n < value.Length; n++)
                    {
                        ProgrInsideGroupCode[n] = value[n];
                    }
                }
            }
        }

        public RightToLeftLanguages() : base() { }

        /// <summary>
        /// FieldFC, FieldPD and FieldFCS are assigned as rtl returns them. The FieldINFO assignment
        /// goes through the virtual setter, which builds a new ProgrInsideGroupCode from it.
        /// </summary>
        protected RightToLeftLanguages(RightToLeftLanguages rtl)
        {
            this.FieldFT = rtl.FieldFT;
            this.FieldFC = rtl.FieldFC;
            this.FieldPD = rtl.FieldPD;
            this.FieldINFO = rtl.FieldINFO;
            this.FieldFCS = rtl.FieldFCS;
        }

        [DispId(50)]
        public void Init_1(byte group_code_1)
        {
            // The length is the minimum-length constant and only slot 0 is filled; any further
            // slots stay 0 and are copied into FieldINFO too.
            this.ProgrInsideGroupCode = new byte[Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_ASK_RIGHTTOLEFT_MIN_BYTE];
            this.ProgrInsideGroupCode[0] = group_code_1;
            UpdateFieldINFO(Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_ASK_RIGHTTOLEFT_MIN_BYTE);
        }

        [DispId(51)]
        public void Init_2(byte group_code_1, byte group_code_2)
        {
            // The length grows by one for each extra code: Init_2 uses the minimum plus 1 and
            // fills slots 0 and 1.
            this.ProgrInsideGroupCode = new byte[Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_ASK_RIGHTTOLEFT_MIN_BYTE + 1];
            this.ProgrInsideGroupCode[0] = group_code_1;
            this.ProgrInsideGroupCode[1] = group_code_2;
            UpdateFieldINFO(Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_ASK_RIGHTTOLEFT_MIN_BYTE + 1);
        }

        [DispId(52)]
        public void Init_3(byte group_code_1, byte group_code_2, byte group_code_3)
        {
            this.ProgrInsideGroupCode = new byte[Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_ASK_RIGHTTOLEFT_MIN_BYTE + 2];
            this.ProgrInsideGroupCode[0] = group_code_1;
            this.ProgrInsideGroupCode[1] = group_code_2;
            this.ProgrInsideGroupCode[2] = group_code_3;
            UpdateFieldINFO(Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_ASK_RIGHTTOLEFT_MIN_BYTE + 2);
        }

        [DispId(53)]
        public void Init_4(byte group_code_1, byte group_code_2, byte group_code_3, byte group_code_4)
        {
            // Example with an execute FieldFT: Init_4(1, 2, 3, 4) fills slots 0 to 3.
            // UpdateFieldINFO then copies the first minimum-plus-3 slots into a new FieldINFO.
            this.ProgrInsideGroupCode = new byte[Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_ASK_RIGHTTOLEFT_MIN_BYTE + 3];
            this.ProgrInsideGroupCode[0] = group_code_1;
            this.ProgrInsideGroupCode[1] = group_code_2;
            this.ProgrInsideGroupCode[2] = group_code_3;
            this.ProgrInsideGroupCode[3] = group_code_4;
            UpdateFieldINFO(Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_ASK_RIGHTTOLEFT_MIN_BYTE + 3);
        }

        [DispId(54)]
        public void InitAsk()
        {
            // With an ask FieldFT, UpdateFieldINFO sets FieldINFO to null and then only runs
            // CalculateFCS; the length argument is not used on that path.
            UpdateFieldINFO(Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_ASK_RIGHTTOLEFT_PD_LEN);
        }

        [DispId(55)]
        new public IMessage Clone()
        {
            // The copy constructor leaves ProgrInsideGroupCode to the FieldINFO setter. A clone
            // whose FieldINFO is null or shorter than the minimum therefore has a null code array.
            return new RightToLeftLanguages(this);
        }

        [DispId(56)]
        new public string ToString()
        {
            return "RightToLeftLanguages";
        }

        /// <summary>
        /// n_gl is the number of bytes copied from ProgrInsideGroupCode into a new FieldINFO array,
        /// so it must not exceed that array's length. base.FieldINFO is used so that the setter
        /// above does not copy the bytes straight back into ProgrInsideGroupCode.
        /// </summary>
        protected void UpdateFieldINFO(int n_gl)
        {
            if (this.FieldFT == Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_ASK)
            {
                base.FieldINFO = null;
            }
            else
            {
                base.FieldINFO = new byte[n_gl];
                for (int n = 0; n < n_gl; n++)
                {
                    base.FieldINFO[n] = this.ProgrInsideGroupCode[n];
                }
            }
            // CalculateFCS runs after FieldINFO has been replaced or cleared, so it sees the new
            // value.
            this.CalculateFCS();            
        }
    }

    [System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)]
    [System.Runtime.InteropServices.Guid("84555F2E-E66A-4a67-B0EC-CD3EDAEDACA8")]
    public class AskRightToLeftLanguages : RightToLeftLanguages, IMessage, IParse
    {
        public AskRightToLeftLanguages() : base()
        {
            // With this FieldFT, any Init_ call on the instance leaves FieldINFO null.
            this.FieldFT = Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_ASK;
            this.FieldFC = new byte[1] { Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_RIGHTTOLEFT };
            this.FieldPD = new byte[1] { Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_EMPTY };
        }

        [DispId(60)]
        new public IMessage Clone()
        {
            // Returns a new request rather than a copy. The ask header is fixed and
            // UpdateFieldINFO keeps FieldINFO null for it, so only a FieldINFO assigned from
            // outside would be lost.
            return new AskRightToLeftLanguages();
        }

        [DispId(61)]
        new public string ToString() 
        {
            return "AskRightToLeftLanguages";
        }
    }

    [System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)]
    [System.Runtime.InteropServices.Guid("EF1252DB-85B1-4e43-B0FA-B9F9B95A89CC")]
    public class ResponseRightToLeftLanguages : RightToLeftLanguages, IMessage, IParse
    {
        public ResponseRightToLeftLanguages() : base()
        {
            this.FieldFT = Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_RESPONSE;
            this.FieldFC = new byte[1] { Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_RIGHTTOLEFT };
            // FieldPD is the three-byte code plus one, and ProgrInsideGroupCode stays unset until
            // an Init_ call or a FieldINFO assignment.
            this.FieldPD = new byte[1] { Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_3_BYTE + 1 };
        }

        /// <summary>
        /// Does not chain to the parameterless constructor. FieldFT is set before Init_1 so that
        /// UpdateFieldINFO takes the copy path, and FieldPD is 1, matching the single code passed.
        /// </summary>
        public ResponseRightToLeftLanguages(byte group_code_1)
        {
            this.FieldFT = Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_RESPONSE;
            this.FieldFC = new byte[1] { Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_RIGHTTOLEFT };
            this.FieldPD = new byte[1] { 0x01};
            Init_1(group_code_1);
        }

        public ResponseRightToLeftLanguages(byte group_code_1, byte group_code_2)
        {
            this.FieldFT = Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_RESPONSE;
            this.FieldFC = new byte[1] { Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_RIGHTTOLEFT };
            this.FieldPD = new byte[1] { 0x02 };
            Init_2(group_code_1, group_code_2);
        }

        public ResponseRightToLeftLanguages(byte group_code_1, byte group_code_2, byte group_code_3)
        {
            this.FieldFT = Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_RESPONSE;
            this.FieldFC = new byte[1] { Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_RIGHTTOLEFT };
            this.FieldPD = new byte[1] { 0x03 };
            Init_3(group_code_1, group_code_2, group_code_3);
        }

        public ResponseRightToLeftLanguages(byte group_code_1, byte group_code_2, byte group_code_3, byte group_code_4)
        {
            this.FieldFT = Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_RESPONSE;
            this.FieldFC = new byte[1] { Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_RIGHTTOLEFT };
            // The four-code form uses the three-byte code plus one for FieldPD, the same value as
            // the parameterless constructor, where the one- to three-code forms use the literals 1
            // to 3.
            this.FieldPD = new byte[1] { Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_3_BYTE + 1 };
            Init_4(group_code_1, group_code_2, group_code_3, group_code_4);
        }

        /// <summary>
        /// Called only by Clone; the base copy constructor carries the header, FieldINFO and
        /// FieldFCS across.
        /// </summary>
        private ResponseRightToLeftLanguages(RightToLeftLanguages rtl) : base(rtl) { }

        [DispId(60)]
        new public IMessage Clone()
        {
            return new ResponseRightToLeftLanguages(this);
        }

        [DispId(61)]
        new public string ToString()
        {
            return "ResponseRightToLeftLanguages";
        }
    }

    [System.Runtime.InteropServices.Guid("0C5FF38D-551F-48de-B17B-804F1F8B7E8E")]
    [System.Runtime.InteropServices.ClassInterface(System.Runtime.InteropServices.ClassInterfaceType.AutoDual)]
    public class ExecuteRightToLeftLanguages : RightToLeftLanguages, IMessage, IParse
    {
        public ExecuteRightToLeftLanguages() : base()
        {
            // Mirrors the response type with the execute FieldFT. Each constructor assigns FieldFT
            // before its Init_ call, so FieldINFO is filled rather than cleared.
            this.FieldFT = Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_EXECUTE;
            this.FieldFC = new byte[1] { Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_RIGHTTOLEFT };
            this.FieldPD = new byte[1] { Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_3_BYTE + 1 };
        }

        public ExecuteRightToLeftLanguages(byte group_code_1)
        {
            this.FieldFT = Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_EXECUTE;
            this.FieldFC = new byte[1] { Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_RIGHTTOLEFT };
            this.FieldPD = new byte[1] { 0x01 };
            Init_1(group_code_1);
        }

        public ExecuteRightToLeftLanguages(byte group_code_1, byte group_code_2)
        {
            this.FieldFT = Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_EXECUTE;
            this.FieldFC = new byte[1] { Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_RIGHTTOLEFT };
            this.FieldPD = new byte[1] { 0x02 };
            Init_2(group_code_1, group_code_2);
        }

        public ExecuteRightToLeftLanguages(byte group_code_1, byte group_code_2, byte group_code_3)
        {
            this.FieldFT = Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_EXECUTE;
            this.FieldFC = new byte[1] { Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_RIGHTTOLEFT };
            this.FieldPD = new byte[1] { 0x03 };
            Init_3(group_code_1, group_code_2, group_code_3);
        }

        public ExecuteRightToLeftLanguages(byte group_code_1, byte group_code_2, byte group_code_3, byte group_code_4)
        {
            this.FieldFT = Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_EXECUTE;
            this.FieldFC = new byte[1] { Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_RIGHTTOLEFT };
            this.FieldPD = new byte[1] { Nit.Pelsario.Comm.Command.Constants.PELSARIO_COMM_CMD_3_BYTE + 1 };
            Init_4(group_code_1, group_code_2, group_code_3, group_code_4);
        }

        private ExecuteRightToLeftLanguages(RightToLeftLanguages rtl) : base(rtl) { }

        [DispId(60)]
        new public IMessage Clone()
        {
            // The private copy constructor keeps the type, so the clone stays an
            // ExecuteRightToLeftLanguages with the same header and FieldINFO.
            return new ExecuteRightToLeftLanguages(this);
        }

        [DispId(61)]
        new public string ToString()
        {
            return "ExecuteRightToLeftLanguages";
        }
    }
}
