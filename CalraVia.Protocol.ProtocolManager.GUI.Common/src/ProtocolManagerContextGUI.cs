/*
 * Holds process-wide GUI settings for the protocol manager as static properties, extending
 * ProtocolManagerContext, and maps its ErrorType values to Windows Forms message box icons. Each
 * property reads and writes a plain static field with no locking or validation, so every reader
 * sees the last value any caller assigned.
 */
using System.Windows.Forms;
using CalraVia.GUI.Template.v2;
using CalraVia.Protocol.ProtocolManager.Common;
 
namespace CalraVia.Protocol.ProtocolManager.GUI.Common
{
    public class ProtocolManagerContextGUI : ProtocolManagerContext
    {
        /// <summary>
        /// Stays null until a caller assigns ThemeManager; nothing here creates a parser.
        /// </summary>
        private static CalraVia.GUI.Template.v2.BTThemeParser _themeManager;
        /// <summary>
        /// Starts as Confirm, so readers get that mode unless OkCancelButtonMode is assigned first.
        /// </summary>
        private static CalraVia.Protocol.ProtocolManager.Common.OKCancelMode _okCancelButtonMode = CalraVia.Protocol.ProtocolManager.Common.OKCancelMode.Confirm;
        /// <summary>
        /// Left at the bool default of false until CancelClosesApplication is set.
        /// </summary>
        private static bool _cancelClosesApplication;
        /// <summary>
        /// Default brand text; the Brand setter accepts any value, including null or an empty
        /// string.
        /// </summary>
        private static string _brand = "CalraVia";

        public static CalraVia.GUI.Template.v2.BTThemeParser ThemeManager
        {
            get
            {
                return _themeManager;
            }
            set
            {
                _themeManager = value;
            }
        }

        public static CalraVia.Protocol.ProtocolManager.Common.OKCancelMode OkCancelButtonMode
        {
            get
            {
                return _okCancelButtonMode;
            }
            set
            {
                _okCancelButtonMode = value;
            }
        }

        public static bool CancelClosesApplication
        {
            get
            {
                return _cancelClosesApplication;
            }
            set
            {
                _cancelClosesApplication = value;
            }
        }

        public static string Brand
        {
            get
            {
                return _brand;
            }
            set
            {
                _brand = value;
            }
        }

        /// <summary>
        /// Returns the icon for an error type through a direct switch; eInformation and any value
        /// outside the five listed cases both yield MessageBoxIcon.None, so an unrecognised type
        /// shows no icon rather than throwing.
        /// </summary>
        public static MessageBoxIcon messageBoxIcon(CalraVia.Protocol.ProtocolManager.Common.ProtocolManagerContext.ErrorType inValue)
        {
            MessageBoxIcon functionReturnValue;
            switch (inValue)
            {
                case CalraVia.Protocol.ProtocolManager.Common.ProtocolManagerContext.ErrorType.eInformation:
                    functionReturnValue = MessageBoxIcon.None;
                    break;
                case CalraVia.Protocol.ProtocolManager.Common.ProtocolManagerContext.ErrorType.eAlert:
                    functionReturnValue = MessageBoxIcon.Hand;
                    break;
                case CalraVia.Protocol.ProtocolManager.Common.ProtocolManagerContext.ErrorType.eFatalException:
                    functionReturnValue = MessageBoxIcon.Asterisk;
                    break;
                case CalraVia.Protocol.ProtocolManager.Common.ProtocolManagerContext.ErrorType.eWarning:
                    functionReturnValue = MessageBoxIcon.Exclamation;
                    break;
                case CalraVia.Protocol.ProtocolManager.Common.ProtocolManagerContext.ErrorType.eQuestion:
                    functionReturnValue = MessageBoxIcon.Question;
                    break;
                default:
                    functionReturnValue = MessageBoxIcon.None;
                    break;
            }
            return functionReturnValue;
        }

    }
}
