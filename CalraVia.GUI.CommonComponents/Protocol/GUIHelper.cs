/*
 * Holds the protocol GUI's current control in a static property shared by the whole process, and
 * maps progress notification types to protocol operation icons.
 */
using System.Windows.Forms;
using CalraVia.GUI.CommonComponents.Grids.PropertyGrids;
using CalraVia.Protocol.ProtocolManager.Common.Model.Providers;

namespace CalraVia.GUI.CommonComponents.Protocol
{
    /// <summary>Helpers of the protocol GUI.</summary>
    public static class GUIHelper
    {
        /// <summary>The control that the protocol GUI currently shows.</summary>
        public static Control ParentControl { get; private set; }

        /// <summary>
        /// There is one value for the whole process, and the last call wins for every caller.
        /// </summary>
        public static void SetParentControl(Control control)
        {
            ParentControl = control;
        }

        public static PrpProtocolOperations.PrpIcon ConvertOperationEventCode2PrpIcon(CoreProviderProgressNotificationType type)
        {
            switch (type)
            {
                case CoreProviderProgressNotificationType.OperationInit:
                    return PrpProtocolOperations.PrpIcon.Init;
                case CoreProviderProgressNotificationType.OperationSuccess:
                    return PrpProtocolOperations.PrpIcon.Success;
                case CoreProviderProgressNotificationType.OperationError:
                    return PrpProtocolOperations.PrpIcon.Error;
                case CoreProviderProgressNotificationType.OperationSkipped:
                    return PrpProtocolOperations.PrpIcon.Skipped;
                // Any other notification type is shown with the Message icon.
                default:
                    return PrpProtocolOperations.PrpIcon.Message;
            }
        }
    }
}
