namespace Nit.Pelsario.Comm.Character
{
    /// <summary>
    /// First byte of the PD field: the width of the INFO length that follows it.
    /// </summary>
    public static class CharacterParam
    {
        /// <summary>PD = [5, len16]</summary>
        public const byte ValueType_DWORD = 0x05;
        /// <summary>PD = [7, len32]</summary>
        public const byte ValueType_DDWORD = 0x07;
    }
}
