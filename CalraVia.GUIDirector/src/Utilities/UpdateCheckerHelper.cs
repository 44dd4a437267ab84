/*
 * Translates dialog enums between the transparent BT window dialogs and the update checker. Dialog
 * results and buttons go one way, and icons and buttons go the other. Unlisted values fall back to
 * OK or Information, except dialog results, which fall back to Cancel.
 */
using System.Windows.Forms;

using CalraVia.GUI.CommonComponents.WPFCustomComponents;
using CalraVia.UpdateChecker;

namespace CalraVia.GUIDirector.Utilities
{
    class UpdateCheckerHelper
    {
        /// <summary>
        /// None maps to Ok, the same as OK; Cancel and any other unlisted result map to Cancel.
        /// </summary>
        internal static MsgBoxResult TranspWindowsDiagRes_to_UpdateCheckerDiagRes(TransparentBTWindowsDialogResult dialogResult)
        {
            switch (dialogResult)
            {
                case TransparentBTWindowsDialogResult.OK:
                    return MsgBoxResult.Ok;
                case TransparentBTWindowsDialogResult.Cancel:
                    return MsgBoxResult.Cancel;
                case TransparentBTWindowsDialogResult.None:
                    return MsgBoxResult.Ok;
                default:
                    return MsgBoxResult.Cancel;
            }
        }

        /// <summary>
        /// Returns WinForms MessageBoxButtons; OKCancel becomes YesNo, so the update checker gets
        /// Yes/No buttons where the dialog had OK/Cancel.
        /// </summary>
        internal static MessageBoxButtons TranspWindowsBtn_to_UpdateCheckerBtn(TransparentBTWindowsButton msgBoxButtons)
        {
            switch (msgBoxButtons)
            {
                case TransparentBTWindowsButton.OK:
                    return MessageBoxButtons.OK;
                case TransparentBTWindowsButton.OKCancel:
                    return MessageBoxButtons.YesNo;
                default:
                    return MessageBoxButtons.OK;
            }
        }

        internal static TransparentBTWindowsIcon UpdateCheckerIcon_to_TranspWindowsIcon(MsgBoxIcon msgBoxIcon)
        {
            // Icons other than Information, Warning and Error become Information.
            switch (msgBoxIcon)
            {
                case MsgBoxIcon.Information:
                    return TransparentBTWindowsIcon.Information;
                case MsgBoxIcon.Warning:
                    return TransparentBTWindowsIcon.Warning;
                case MsgBoxIcon.Error:
                    return TransparentBTWindowsIcon.Error;
                default:
                    return TransparentBTWindowsIcon.Information;
            }
        }

        internal static TransparentBTWindowsButton UpdateCheckerBtn_to_TranspWindowsBtn(MsgBoxButtons msgBoxButton)
        {
            // Any MsgBoxButtons value other than OK and OKCancel becomes OK.
            switch(msgBoxButton)
            {
                case MsgBoxButtons.OK:
                    return TransparentBTWindowsButton.OK;
                case MsgBoxButtons.OKCancel:
                    return TransparentBTWindowsButton.OKCancel;
                default:
                    return TransparentBTWindowsButton.OK;
            }
        }
    }
}
