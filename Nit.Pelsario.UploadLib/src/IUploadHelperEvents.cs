/*
 * Declares a COM event interface, bound late through IDispatch, that reports an upload's outcome
 * with an error code, extra text and the response session.
 */
using System;
using System.Runtime.InteropServices;
using BTLog;
using Nit.Pelsario.Comm.Command;
using Nit.Pelsario.Comm.CommandManager;
using Nit.Pelsario.UploadLib;

namespace Nit.Pelsario.UploadLib {
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    [Guid("6A4B99D3-7983-4aae-83E7-7237D0BA05D8")]
    public interface IUploadHelperEvents {
        /// <summary>
        /// COM clients bind this event by dispatch ID 1, so changing it breaks existing handlers.
        /// </summary>
        [DispId(1)]
        void OnUploadResult(Uploader.UploadError error, string additional, Nit.Pelsario.Comm.SessionManager.Session responseSession);
    }
}
