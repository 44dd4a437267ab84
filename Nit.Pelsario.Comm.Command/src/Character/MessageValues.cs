namespace Nit.Pelsario.Comm.Character
{
    /// <summary>
    /// FC values of the Character dialect's messages.
    /// </summary>
    public static class MessageValues
    {
        /// <summary>'t'</summary>
        public const byte AudioTrackFrameCode = 0x74;
        /// <summary>'i'</summary>
        public const byte FontCharFrameCode = 0x69;
    }
}
