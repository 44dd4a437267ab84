/*
 * Tells whether additional information comes from an attribute or a sub-node.
 */
namespace CalraVia.SVM.Utility
{
    internal enum AdditionalInfoType
    {
        Attribute,
        SubNode
    }
}
