/*
 * COM-visible contract implemented by each message class: the FieldINFO and FieldFCS arrays, a
 * byte-array form, cloning and a validation hook, each with a fixed dispatch id.
 */
using System;
using System.Runtime.InteropServices;

namespace Nit.Pelsario.Comm.Command {
    [Guid("F7A0EC1B-3CBA-4891-B2BC-47BC47EBE4CB")]
    public interface IMessage : IParse {
        [DispId(4)]
        byte[] FieldINFO {
            get;
            set;
        }

        [DispId(5)]
        Byte[] FieldFCS{
            get;
            set;
        }

        [DispId(6)]
        String ToString();

        [DispId(7)]
        Byte[] ToByteArray();

        /// <summary>
        /// The implementations shown return a new object of their own type with copied FieldPD and
        /// FieldINFO arrays.
        /// </summary>
        [DispId(8)]
        IMessage Clone();

        [DispId(9)]
        OnValidate Validate {
            get;
            set;
        }
    }
}
