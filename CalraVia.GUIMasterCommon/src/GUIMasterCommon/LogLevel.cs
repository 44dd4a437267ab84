using CalraVia.Core.Logging;

namespace CalraVia.GUIMasterCommon
{
    /// <summary>Log levels that callers compare LogManager.GetLogLevel() with.</summary>
    public static class LogLevel
    {
        public const int DEBUG = (int)Logger.LogLevelEnum.DEBUG_LEVEL;
    }
}
