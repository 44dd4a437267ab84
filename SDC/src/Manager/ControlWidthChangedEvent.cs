/*
 * Declares a callback signature receiving a row and a columns integer.
 */
namespace CalraVia.SDC.Manager
{
    internal delegate void ControlWidthChangedEvent(int row, int columns);
}
