/*
 * Delegate signatures for starting and stopping a device wizard.
 */
using System;

namespace CalraVia.Data.Backoffice.DBManager_WPF {
    public delegate void startDeviceWizard(int deviceId, int pageId);
    public delegate void stopDeviceWizard(Boolean restart);
}
