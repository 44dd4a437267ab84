/*
 * Defines the erase command messages as byte-field frames built on Message. The three Execute
 * classes all preset FT 125 and FC 0x09 and differ by the single PD byte. With 0x00 there is no
 * INFO; with 0x01 there is one INFO byte holding an erase code; with 0x03 there are three INFO
 * bytes holding an erase code and a 16-bit object index. The Ex and Exx classes parse INFO back
 * into EraseCode and ObjIndex through their FieldINFO setters, and their Init methods write INFO
 * and then restore those properties. Each Clone starts from a new instance of the same type and
 * copies PD and INFO into fresh arrays.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command
{
    [Guid("528C4180-382C-4507-BDCD-1D0DB3EC7899")]
    public class Erase : Message, IMessage, IParse
    {
        public Erase()
        {
        }

        [DispId(40)]
        public new string ToString()
        {
            return "Erase";
        }

        /// <summary>
        /// Copies only PD and INFO into new arrays; FT and FC are not copied, and a null source
        /// array stays null in the clone.
        /// </summary>
        [DispId(41)]
        public new IMessage Clone()
        {
            Erase e = new Erase();
            Byte[] data_ = null;
            if (FieldPD != null)
            {
                data_ = new Byte[base.FieldPD.Length];
                for (int i = 0; i < base.FieldPD.Length; i++)
                {
                    data_[i] = base.FieldPD[i];
                }
            }
            e.FieldPD = data_;
            data_ = null;
            if (FieldINFO != null)
            {
                data_ = new Byte[base.FieldINFO.Length];
                for (int i = 0; i < base.FieldINFO.Length; i++)
                {
                    data_[i] = base.FieldINFO[i];
                }
            }
            e.FieldINFO = data_;
            return e;
        }
    }

    [Guid("2215222E-4653-44df-9534-F89A7194540C")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class ExecuteErase : Erase, IMessage, IParse
    {
        public ExecuteErase()
        {
            this.FieldFT = 125;
            this.FieldFC = new byte[1];
            this.FieldFC[0] = 0x09;
            this.FieldPD = new byte[1];
            this.FieldPD[0] = 0x00;
        }


        [DispId(50)]
        public new string ToString()
        {
            return "ExecuteErase";
        }

        [DispId(51)]
        public new IMessage Clone()
        {
            ExecuteErase e = new ExecuteErase();
            Byte[] data_ = null;
            if (FieldPD != null)
            {
                data_ = new Byte[base.FieldPD.Length];
                for (int i = 0; i < base.FieldPD.Length; i++)
                {
                    data_[i] = base.FieldPD[i];
                }
            }
            e.FieldPD = data_;
            data_ = null;
            if (FieldINFO != null)
            {
                data_ = new Byte[base.FieldINFO.Length];
                for (int i = 0; i < base.FieldINFO.Length; i++)
                {
                    data_[i] = base.FieldINFO[i];
                }
            }
            e.FieldINFO = data_;
            return e;
        }
    }

    [Guid("83EB6517-D95D-4366-A526-1E9A7CDE97FB")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class ExecuteEraseEx : Erase, IMessage, IParse
    {
        public ExecuteEraseEx()
        {
            this.FieldFT = 125;
            this.FieldFC = new byte[1];
            this.FieldFC[0] = 0x09;
            this.FieldPD = new byte[1];
            this.FieldPD[0] = 0x01;
            // The one-byte INFO passes through this class's parsing setter, so EraseCode starts at
            // 0.
            this.FieldINFO = new byte[1];
        }

        public ExecuteEraseEx(byte eraseCode) : this()
        {
            this.Init(eraseCode);
        }

        /// <summary>
        /// The setter runs while the new array is still zero and sets EraseCode to 0. The code byte
        /// is written into INFO afterwards, so EraseCode must be assigned explicitly or it would
        /// stay 0.
        /// </summary>
        [DispId(52)]
        public void Init(byte eraseCode)
        {
            this.FieldINFO = new byte[1];
            this.FieldINFO[0] = eraseCode;

            EraseCode = eraseCode;
        }


        /// <summary>
        /// Mirrors INFO[0], but only when INFO is assigned through this class's setter or Init, not
        /// when a byte of the existing array is changed in place.
        /// </summary>
        [DispId(50)]
        public byte EraseCode { get; internal set; }

        /// <summary>
        /// Hides the base property, so a set through an Erase or Message reference does not update
        /// EraseCode. A null or empty INFO leaves EraseCode unchanged.
        /// </summary>
        [DispId(51)]
        public new byte[] FieldINFO
        {
            get { return base.FieldINFO; }
            set 
            {
                base.FieldINFO = value;
                if (value != null && value.Length > 0)
                {
                    this.EraseCode = FieldINFO[0];
                }
            }
        }

        [DispId(53)]
        public new string ToString()
        {
            return "ExecuteEraseEx";
        }

        /// <summary>
        /// If the source INFO is null, the clone's INFO becomes null while its EraseCode stays 0
        /// from the constructor.
        /// </summary>
        [DispId(54)]
        public new IMessage Clone()
        {
            ExecuteEraseEx e = new ExecuteEraseEx();
            Byte[] data_ = null;
            if (FieldPD != null)
            {
                data_ = new Byte[base.FieldPD.Length];
                for (int i = 0; i < base.FieldPD.Length; i++)
                {
                    data_[i] = base.FieldPD[i];
                }
            }
            e.FieldPD = data_;
            data_ = null;
            if (FieldINFO != null)
            {
                data_ = new Byte[base.FieldINFO.Length];
                for (int i = 0; i < base.FieldINFO.Length; i++)
                {
                    data_[i] = base.FieldINFO[i];
                }
            }
            e.FieldINFO = data_;
            return e;
        }
    }

    [Guid("91CFBCB0-68AF-4F81-8E66-DC1842DF35D9")]
    [ClassInterface(ClassInterfaceType.AutoDual)]
    public class ExecuteEraseExx : Erase, IMessage, IParse
    {
        public ExecuteEraseExx()
        {
            this.FieldFT = 125;
            this.FieldFC = new byte[1];
            this.FieldFC[0] = 0x09;
            this.FieldPD = new byte[1];
            this.FieldPD[0] = 0x03;
            // As in ExecuteEraseEx, the zeroed INFO goes through the parsing setter, so EraseCode
            // and ObjIndex both start at 0.
            this.FieldINFO = new byte[3];
        }

        /// <summary>
        /// The ushort index keeps its bits as Int16, e.g. 0x8001 becomes -32767 and is still
        /// written as bytes 0x80 and 0x01.
        /// </summary>
        public ExecuteEraseExx(byte eraseCode, ushort objIndex)
            : this()
        {
            Init(eraseCode, (Int16)objIndex);
        }

        /// <summary>
        /// The properties are assigned again after writing because the setter parsed the array
        /// while it was still all zero. CalculateFCS runs last, so it sees the finished INFO.
        /// </summary>
        [DispId(53)]
        public void Init(byte eraseCode, Int16 objIndex)
        {
            this.FieldINFO = new byte[3];
            this.FieldINFO[0] = eraseCode;
            // High byte first, e.g. objIndex 300 (0x012C) with code 5 gives INFO {5, 0x01, 0x2C}.
            this.FieldINFO[1] = (byte)((UInt16)objIndex >> 8);
            this.FieldINFO[2] = (byte)(UInt16)objIndex;

            EraseCode = eraseCode;
            ObjIndex = objIndex;
            CalculateFCS();
        }

        [DispId(50)]
        public byte EraseCode { get; internal set; }

        [DispId(51)]
        public Int16 ObjIndex { get; internal set; }

        /// <summary>
        /// Hides the base property, so only sets through this type parse EraseCode and ObjIndex.
        /// </summary>
        [DispId(52)]
        public new byte[] FieldINFO
        {
            get { return base.FieldINFO; }
            set
            {
                base.FieldINFO = value;
                Byte[] bytesConvertIndex = new Byte[2];

                if (value != null && value.Length > 0)
                {
                    this.EraseCode = FieldINFO[0];

                    // A one- or two-byte INFO updates EraseCode and leaves ObjIndex as it was.
                    if (value.Length >= 3)
                    {
                        // The bytes go into the buffer reversed because BitConverter reads in host
                        // byte order; on a little-endian host {x, 0x01, 0x2C} reads as 0x012C =
                        // 300.
                        bytesConvertIndex[1] = FieldINFO[1];
                        bytesConvertIndex[0] = FieldINFO[2];
                        ObjIndex = BitConverter.ToInt16(bytesConvertIndex, 0);
                    }
                }
            }
        }

        [DispId(54)]
        public new string ToString()
        {
            return "ExecuteEraseExx";
        }

        [DispId(55)]
        public new IMessage Clone()
        {
            ExecuteEraseExx e = new ExecuteEraseExx();
            Byte[] data_ = null;
            if (FieldPD != null)
            {
                data_ = new Byte[base.FieldPD.Length];
                for (int i = 0; i < base.FieldPD.Length; i++)
                {
                    data_[i] = base.FieldPD[i];
                }
            }
            e.FieldPD = data_;
            data_ = null;
            if (FieldINFO != null)
            {
                data_ = new Byte[base.FieldINFO.Length];
                for (int i = 0; i < base.FieldINFO.Length; i++)
                {
                    data_[i] = base.FieldINFO[i];
                }
            }
            e.FieldINFO = data_;
            return e;
        }
    }

}
