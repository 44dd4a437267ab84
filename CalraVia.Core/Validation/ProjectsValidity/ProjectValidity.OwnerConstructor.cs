namespace CalraVia.Core.Validation.ProjectsValidity
{
    public partial class ProjectValidity
    {
        /// <summary>The validity of an owner, for no project in particular.</summary>
        public ProjectValidity(int ownerId) : this()
        {
            _ownerId = ownerId;
        }
    }
}
