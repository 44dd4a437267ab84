namespace CalraVia.Core.CommonEnums
{
    /// <summary>
    /// How a component takes a project XML handed to it.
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
