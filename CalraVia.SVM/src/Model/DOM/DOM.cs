// Namespaces that the part's files import and use no type of: declared so that they compile.
namespace CalraVia.SVM.Model.DOM
{
}

namespace CalraVia.SVM.Exceptions
{
}

namespace CalraVia.Core.Xml
{
}
