namespace CalraVia.Protocol.ProtocolManager.Common.Model.DevInfos
{
    /// <summary>A device's object model code, as appParams.xml (modObjs) and the device give it.</summary>
    public class ObjectModel
    {
        private ObjectModel(string rawValue)
        {
            RawValue = rawValue;
        }

        public string RawValue { get; private set; }

        public static ObjectModel FromValue(string rawValue)
        {
            return new ObjectModel(rawValue == null ? null : rawValue.Trim());
        }

        public override string ToString()
        {
            return RawValue;
        }
    }
}
