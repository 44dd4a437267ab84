namespace CalraVia.Protocol.ProtocolManager.Common.Model.DevInfos
{
    public enum MsgType
    {
        INFO,
        CONFIRM
    }

    /// <summary>
    /// A message shown to the user before or after an operation.
    /// </summary>
    public partial class UserMessage
    {
        public MsgType MsgType { get; set; }
        /// <summary>Resource key of the message.</summary>
        public string MsgKey { get; set; }
        /// <summary>Resource key of the error raised when a confirmation is refused.</summary>
        public string ErrorKey { get; set; }
    }
}
