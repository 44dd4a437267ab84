namespace CalraVia.SDC.Manager
{
    /// <summary>
    /// Defines the SDC work mode
    /// </summary>
    public enum SDCMode
    {
        /// <summary>
        /// No define
        /// </summary>
        Undefined = 0,
        /// <summary>
        /// SDC has been instanced for a Static project. This means that the project will not change inside the container.
        /// </summary>
        Static = 1,
        /// <summary>
        /// SDC has been instanced for a Dynamic project. This means that the project will change inside the container.
        /// </summary>
        Dynamic = 2,
    }
}
