namespace CalraVia.Core.Resources
{
    public partial class BTResourceManager
    {
        /// <summary>The text of the key (the key itself if the file lacks it) formatted with the arguments.</summary>
        public string GetString(string name, string[] args)
        {
            string text = GetString(name) ?? name;
            return args == null || args.Length == 0 ? text : string.Format(text, args);
        }

        /// <summary>The text of the key (the key itself if the file lacks it) formatted with one argument.</summary>
        public string GetString(string name, string arg)
        {
            return GetString(name, new[] { arg });
        }
    }
}
