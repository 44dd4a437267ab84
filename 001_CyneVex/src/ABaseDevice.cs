namespace CyneVex
{
    /// <summary>
    /// Base of every device of the model, catalogue and plant alike.
    /// </summary>
    public abstract class ABaseDevice
    {
    }
}
