namespace CalraVia.GUI.Template.v2
{
    public partial class BTThemeParser
    {
        /// <summary>Whether the theme lays controls out right to left (set for Arabic).</summary>
        public bool RightToLeft { get; set; }
    }
}
