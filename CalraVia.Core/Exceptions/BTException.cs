using System;
using CalraVia.Core.Events;

namespace CalraVia.Core.Exceptions
{
    /// <summary>
    /// Exception of the framework: carries an error code, the enum type that names the code,
    /// the arguments of its message and a formatted message.
    /// </summary>
    [Serializable]
    public partial class BTException : Exception
    {
        readonly string _message;

        /// <summary>Error code (a value of ErrorEnumType when that is set).</summary>
        public int ErrorCode { get; set; }

        /// <summary>Enum type whose member names the error code (null if none).</summary>
        public Type ErrorEnumType { get; set; }

        /// <summary>Arguments of the message.</summary>
        public object[] Args { get; set; }

        /// <summary>Code given as text (constructor (string code, string message)).</summary>
        public string Code { get; set; }

        public BTException() : this(-1, null, null, null, null) { }

        public BTException(string message) : this(-1, message, null, null, null) { }

        public BTException(string message, Exception innerException) : this(-1, message, null, null, innerException) { }

        public BTException(string code, string message) : this(-1, message, null, null, null) { Code = code; }

        public BTException(string code, string message, Exception innerException) : this(-1, message, null, null, innerException) { Code = code; }

        /// <summary>Message (or resource key) with the arguments it is formatted with.</summary>
        public BTException(string message, params object[] args) : this(-1, message, null, args, null) { }

        public BTException(int errorCode) : this(errorCode, null, null, null, null) { }

        public BTException(int errorCode, Type errorEnumType) : this(errorCode, null, errorEnumType, null, null) { }

        public BTException(int errorCode, params object[] args) : this(errorCode, null, null, args, null) { }

        public BTException(int errorCode, string[] args, Type errorEnumType) : this(errorCode, null, errorEnumType, args, null) { }

        public BTException(int errorCode, string message, Type errorEnumType) : this(errorCode, message, errorEnumType, null, null) { }

        public BTException(BTExceptionCodes code) : this((int)code, null, typeof(BTExceptionCodes), null, null) { }

        public BTException(ErrorCode code, string arg) : this((int)code, null, typeof(ErrorCode), new object[] { arg }, null) { }

        public BTException(ErrorCode code, Exception innerException) : this((int)code, null, typeof(ErrorCode), null, innerException) { }

        BTException(int errorCode, string message, Type errorEnumType, object[] args, Exception innerException)
            : base(message, innerException)
        {
            ErrorCode = errorCode;
            ErrorEnumType = errorEnumType;
            Args = args ?? new object[0];
            _message = message;
        }

        /// <summary>Name of the error code in ErrorEnumType, or null.</summary>
        public string ErrorName
        {
            get { return ErrorEnumType != null && ErrorEnumType.IsEnum ? Enum.GetName(ErrorEnumType, ErrorCode) : null; }
        }

        /// <summary>
        /// The message formatted with Args; without a message, the name of the error code
        /// (or the code itself) followed by the arguments.
        /// </summary>
        public override string Message
        {
            get
            {
                if (_message != null)
                    return Args.Length == 0 ? _message : string.Format(_message, Args);
                string head = ErrorName ?? (ErrorCode != -1 ? "Error " + ErrorCode : base.Message);
                if (InnerException != null) head += ": " + InnerException.Message;
                return Args.Length == 0 ? head : head + ": " + string.Join(", ", Args);
            }
        }
    }
}
