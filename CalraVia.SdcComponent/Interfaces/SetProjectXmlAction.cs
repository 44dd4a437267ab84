namespace CalraVia.SdcComponent.Interfaces
{
    /// <summary>
    /// How a component takes a project XML handed to it (the same values as
    /// CalraVia.Core.CommonEnums.SetProjectXmlAction, see SDCCommonUtils).
    /// </summary>
    public enum SetProjectXmlAction
    {
        NewProject,
        FirstUpdate,
        Reload,
        ReloadFromBuilder,
        ReplaceAll,
        ReplaceLeavesInGM
    }
}
