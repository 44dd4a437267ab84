namespace CalraVia.UpdateChecker.Model
{
    /// <summary>The stage of the software (appParams application/stage), told to the update server.</summary>
    public enum Stage
    {
        Final,
        Test
    }
}
