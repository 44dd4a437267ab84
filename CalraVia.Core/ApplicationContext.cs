namespace CalraVia.Core
{
    /// <summary>
    /// Application context in which a component is shown (-1 means all contexts).
    /// </summary>
    public enum ApplicationContext
    {
        OfflineCLL,
        OnlineCLL
    }
}
