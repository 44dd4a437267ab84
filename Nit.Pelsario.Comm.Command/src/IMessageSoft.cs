namespace Nit.Pelsario.Comm.Command
{
    using System;
    using System.Runtime.InteropServices;

    [Guid("C21FEBD1-4B7A-4b31-AC55-BD6ED291BEC3")]
    public interface IMessageSoft : IMessage, IParse
    {
        /// <summary>
        /// Determines whether validation for the written data is correct.
        /// </summary>
        /// <param name="pd">A <see cref="System.Byte"/>[] that represents the pd field of the frame.</param>
        /// <returns>true on success; false otherwise.</returns>
        [DispId(40)]
        bool IsValid(byte[] pd);

        /// <summary>
        /// Clones a new message with the same and initialize the pd field.
        /// </summary>
        /// <param name="pd">An <see cref="Byte"/>[] that represents the pd field of the frame.</param>
        /// <returns>A <see cref="IMessage"/>.</returns>
        [DispId(41)]
        IMessage Clone(byte[] pd);
    }
}
