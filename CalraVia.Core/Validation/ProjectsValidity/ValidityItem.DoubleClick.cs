namespace CalraVia.Core.Validation.ProjectsValidity
{
    public partial class ValidityItem
    {
        /// <summary>Whether double-clicking the item leads to where it stands (false for items that stand for a whole project).</summary>
        public bool RaiseDoubleClick { get; set; } = true;
    }
}
