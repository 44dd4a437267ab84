using CalraVia.Protocol.ProtocolManager.Common.Model.DevInfos;

namespace CalraVia.GUIDirector.Protocol.ProtocolManagers
{
    /// <summary>The devices of the BTesu protocols (USB serial, USB RNDIS, XP).</summary>
    internal class BTEsuManager : ProtocolManagerBase
    {
        internal BTEsuManager(DeviceAttributes deviceAttributes)
            : base(deviceAttributes)
        {
        }

        internal override EvolutedDevice CreateSingleDeviceInfo()
        {
            return new EvolutedDevice();
        }
    }
}
