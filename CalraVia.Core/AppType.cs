namespace CalraVia.Core
{
    /// <summary>
    /// The kind of application that a product's appParams.xml chooses. The parser of appParams.xml sets the
    /// short names (DE, VC, SVM), the GUIDirector's controllers test the long ones and the main window loads the
    /// panes of DeviceConfiguration, ProjectConfiguration or VC3Core: the names of one kind share its value.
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
        PowerControllKeyO = MultiConfiguratorNoDeviceDef,
        ProjectConfiguration = MonoConfigurator,
        DeviceConfiguration = MultiConfigurator,
        VC3Core = MultiConfiguratorNoDeviceDef
    }
}
