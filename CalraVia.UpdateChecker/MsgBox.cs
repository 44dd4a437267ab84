namespace CalraVia.UpdateChecker
{
    /// <summary>The answer of the user to a message of the update check.</summary>
    public enum MsgBoxResult
    {
        Ok,
        Cancel
    }

    public enum MsgBoxButtons
    {
        OK,
        OKCancel
    }

    public enum MsgBoxIcon
    {
        Information,
        Warning,
        Error
    }

    /// <summary>What a message of the update check tells.</summary>
    public enum MessageCode
    {
        NewVersionAvailable,
        NoNewVersion,
        ServerUnreachable,
        DownloadCompleted,
        DownloadFailed
    }
}
