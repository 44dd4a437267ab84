// The namespace of the product's logger that IUploadHelperEvents.cs imports; that file uses none of its members,
// the log calls go to Nit.CalraVia.Common.Logger.Log.
namespace BTLog
{
}
