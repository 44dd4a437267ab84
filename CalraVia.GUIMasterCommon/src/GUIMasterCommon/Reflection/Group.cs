using System.Collections.Generic;
using System.Xml;

namespace CalraVia.GUIMasterCommon.Reflection
{
    /// <summary>
    /// A group of components shown together, parsed from
    /// &lt;group name=".."&gt;&lt;title&gt;..&lt;/title&gt;&lt;image&gt;..&lt;/image&gt;&lt;component&gt;component name&lt;/component&gt;..&lt;/group&gt;.
    /// </summary>
    public class Group
    {
        public string Name { get; set; }

        /// <summary>Resource key of the group's title.</summary>
        public string Title { get; set; }

        public string Image { get; set; }

        public List<Component> Components { get; set; }

        /// <summary>Parses the group node; each component it names must be one of components.</summary>
        public static Group ParseComponent(XmlNode node, List<Component> components)
        {
            try
            {
                Group group = new Group
                {
                    Name = node.Attributes["name"].Value,
                    Title = node.SelectSingleNode("title").InnerText,
                    Image = node.SelectSingleNode("image") == null ? null : node.SelectSingleNode("image").InnerText,
                    Components = new List<Component>()
                };
                foreach (XmlNode componentNode in node.SelectNodes("component"))
                    group.Components.Add(components.Find(c => c.Name == componentNode.InnerText.Trim()) ?? throw new KeyNotFoundException());
                return group;
            }
            catch
            {
                throw new Core.Exceptions.BTException((int)ErrorCodes.GroupNodeNotValid, typeof(ErrorCodes));
            }
        }
    }
}
