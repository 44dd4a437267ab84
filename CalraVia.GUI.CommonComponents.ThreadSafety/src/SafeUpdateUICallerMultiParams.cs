namespace CalraVia.GUI.CommonComponents.ThreadSafety
{
    /// <summary>A GUI update that ThreadSafetyHelper runs on the control's thread.</summary>
    public delegate void SafeUpdateUICallerMultiParams(params object[] args);
}
