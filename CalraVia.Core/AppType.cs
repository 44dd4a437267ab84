namespace CalraVia.Core
{
    /// <summary>
    /// The kind of application that a product's appParams.xml chooses. The parser of appParams.xml sets the
    /// short names (DE, VC, SVM), the controllers test the long ones: each short name is the value of its long one.
    /// </summary>
    public enum AppType
    {
        UNDEFINED = 0,
        MonoConfigurator,
        MultiConfigurator,
        MultiConfiguratorNoDeviceDef,
        PowerControllKeyOConfigurator,
        KeyOLibrary,

        // names used by callers
        DE = MonoConfigurator,
        VC = MultiConfigurator,
        SVM = MultiConfiguratorNoDeviceDef,
        PowerControllKeyO = MultiConfiguratorNoDeviceDef
    }
}
