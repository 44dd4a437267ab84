/*
 * Identifies where a drag-and-drop operation started; Undefined is zero.
 */
namespace CalraVia.GUIMaster.Common
{
    public enum DragAndDropSender
    {
        Undefined,
        Searcher,
        DeviceSelector,
        Project,
    }
}
