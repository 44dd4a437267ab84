namespace CalraVia.UpdateChecker.Model
{
    /// <summary>The release status of the software (appParams application/status), told to the update server.</summary>
    public enum Status
    {
        Released,
        Beta,
        Alpha
    }
}
