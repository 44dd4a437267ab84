using System.Collections.Generic;

namespace CalraVia.GalviVex.Model
{
    /// <summary>
    /// This class contains a template <br/>
    /// (more precisely the attribute of a tmplate element and a list of its child categories and parameters)
    /// </summary>
    internal class Template
    {
        internal string Tid { get; set; }
        internal Node Node { get; set; }
        internal List<Category> Categories { get; set; }
        internal List<Parameter> Parameters { get; set; }

        internal List<Template> ChildTemplate { get; set; }

        internal Template()
        {
            ChildTemplate = new List<Template>();
        }

        internal void AddChildTemplate(Template t)
        {
            ChildTemplate.Add(t);
        }

        internal string GetNodeId()
        {
            return Node.Nid;
        }

        internal Category GetCategory(string cid)
        {
            foreach (Category c in Categories)
            {
                if (c.Cid == cid)
                    return c;
            }
            return null;
        }

        internal Parameter GetParameter(string pid)
        {
            foreach (Parameter p in Parameters)
            {
                if (p.Pid == pid)
                    return p;
            }
            return null;
        }
    }
}
