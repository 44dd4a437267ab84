namespace Nit.Pelsario.Comm.Command
{
    /// <summary>
    /// FC of the messages written with FunctionType. Diagnostic is the FC of AskDiagnostic;
    /// the others appear nowhere else and take free FC slots, which the device stand-in shares.
    /// </summary>
    public enum Function : byte
    {
        Date = 0x65,
        DefaultLanguage = 0x73,
        LangAudioTrack = 0x77,
        Diagnostic = 0x86,
    }
}
