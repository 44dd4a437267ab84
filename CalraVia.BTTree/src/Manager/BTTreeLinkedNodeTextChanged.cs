/*
 * Callback signature carrying a numeric id, a category id and a new text value.
 */
namespace CalraVia.BTTree.Manager
{
    public delegate void BTTreeLinkedNodeTextChanged(int id, string categoryId, string value);
}
