namespace Nit.Pelsario.Comm.Command
{
    /// <summary>
    /// Frame values named by the messages of the Constants dialect.
    /// FT, PD and skin values are those the sibling classes write as literals; the FCs of HwVersion,
    /// IsMasterClock and RightToLeftLanguages appear nowhere else and take free FC slots, which the device stand-in shares.
    /// </summary>
    public static class Constants
    {
        public const byte PELSARIO_COMM_CMD_EXECUTE = Message.EXECUTE;
        public const byte PELSARIO_COMM_CMD_ASK = Message.ASK;
        public const byte PELSARIO_COMM_CMD_RESPONSE = Message.RESPONSE;

        public const byte PELSARIO_COMM_CMD_EMPTY = 0x00;
        public const byte PELSARIO_COMM_CMD_1_BYTE = 0x01;
        public const byte PELSARIO_COMM_CMD_3_BYTE = 0x03;

        public const byte PELSARIO_COMM_CMD_FONTCHAR = 0x69;
        public const byte PELSARIO_COMM_MSG_FONTCHAR_MIN_BYTE = 5;

        public const byte PELSARIO_COMM_CMD_NOEGOSK = 0x64;
        public const byte PELSARIO_COMM_CMD_NOEGOSK_LONG = 0x04;
        public const byte PELSARIO_COMM_CMD_NOEGOSK_LONG_LEN = 0x05;
        public const byte PELSARIO_COMM_CMD_NOEGOSK_LONGEX_1 = 0x00;
        public const byte PELSARIO_COMM_CMD_NOEGOSK_LONGEX_2 = 0x0A;

        public const byte PELSARIO_COMM_CMD_HWVERSION = 0x82;
        public const byte PELSARIO_COMM_CMD_TMSYNC = 0x87;
        public const byte PELSARIO_COMM_CMD_RIGHTTOLEFT = 0x63;
        public const byte PELSARIO_COMM_CMD_ASK_RIGHTTOLEFT_MIN_BYTE = 1;
        public const byte PELSARIO_COMM_CMD_ASK_RIGHTTOLEFT_PD_LEN = 0;
    }
}
