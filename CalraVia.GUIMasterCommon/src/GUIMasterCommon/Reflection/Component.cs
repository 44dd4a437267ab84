using System;
using System.Xml;
using System.Collections.Generic;
using CalraVia.Core;

namespace CalraVia.GUIMasterCommon.Reflection
{
    public class Component
    {
        const string _nameAttribute = "name";
        const string _onlyLogAttribute = "onlyLog";
        const string _pathSubLeaf = "path";
        const string _namespaceSubLeaf = "namespace";
        const string _propertiesXPath = "properties/property";
        const string _xmlIsolatedAttrib = "xmlIsolated";
        const string _graficsSubLeaf = "grafics";
        const string _ctxAttribute = "context";

        const string _isAutoInitializableLeaf = "isAutoInitializable";

        #region public

        /// <summary>
        /// Indica se il plugin può essere automaticamente deserializzato dalla modalità 
        /// configuratore.
        /// </summary>
        public bool IsAutoInitializable { get; set; }

        /// <summary>
        /// A flag to indicate the application context in which the component is shown.
        /// Value -1 means "all contexts".
        /// </summary>
        public ApplicationContext Context { get; set; }

        /// <summary>
        /// A string identifying the module name
        /// </summary>
        public string Name { get; set; }

        public string Path { get; set; }

        public string NameSpace { get; set; }

        public bool IsOnlyLog { get; set; }

        /// <summary>
        /// When true, the GM is not initialized with the current xml, so
        /// such a component have local or persistent memory (file, registry, ecc)
        /// Default value is False, so GMC for grid uses the current xml.
        /// </summary>
        public bool XmlIsolated { get; set; }

        public List<string> Properties { get; set; }

        public Grafics GraficsConfig
        {
            get;
            set;
        }


        #region construction parse

        public static Component ParseComponent(XmlNode node)
        {
            try
            {
                XmlNode graficsNode = node.SelectSingleNode(_graficsSubLeaf);

                Grafics showingProperties = null;
                if (graficsNode != null)
                    showingProperties = new Grafics(node.Attributes[_nameAttribute].Value, graficsNode);

                bool onlylog = false;
                if (node.Attributes[_onlyLogAttribute] != null)
                {
                    string onlyLogVal = node.Attributes[_onlyLogAttribute].Value;
                    onlylog = (onlyLogVal == "1");
                }

                ApplicationContext ctx = (ApplicationContext)(-1);
                XmlNode ctxNode = node.SelectSingleNode(_ctxAttribute);
                if (ctxNode != null)
                    ctx = (ApplicationContext)Enum.Parse(typeof(ApplicationContext), ctxNode.InnerText);

                bool autoInit = true;
                XmlNode autoInitNode = node.SelectSingleNode(_isAutoInitializableLeaf);
                if (autoInitNode != null)
                    autoInit = bool.Parse(autoInitNode.InnerText);

                List<String> propertyList = new List<String>();
                XmlNodeList nodeList = node.SelectNodes(_propertiesXPath);
                if (nodeList != null && nodeList.Count != 0)
                {
                    foreach (XmlNode child in nodeList)
                        propertyList.Add(child.InnerText);
                }

                Component plugin = new Component()
                {
                    Name = node.Attributes[_nameAttribute].Value,
                    NameSpace = node.SelectSingleNode(_namespaceSubLeaf).InnerText,
                    Path = node.SelectSingleNode(_pathSubLeaf).InnerText,
                    Properties = propertyList,
                    GraficsConfig = showingProperties,
                    IsOnlyLog = onlylog,
                    Context = ctx,
                    IsAutoInitializable = autoInit
                };
                if (node.Attributes[_xmlIsolatedAttrib] != null)
                {
                    plugin.XmlIsolated = bool.Parse(node.Attributes[_xmlIsolatedAttrib].Value);
                }
                return plugin;
            }
            catch
            {
                throw new Core.Exceptions.BTException((int)ErrorCodes.ComponentsNodeNotValid, typeof(ErrorCodes));
            }
        }

        #endregion

        #region override

        /// <summary>
        /// Overrides the Equals method comparing the actual Name
        /// with the Name of the Component received as parameter.
        /// </summary>
        /// <param name="obj"></param>
        /// <returns></returns>
        public override bool Equals(object obj)
        {
            if (!(obj is Component))
                return false;

            Component plugin = obj as Component;

            return plugin.Name.Equals(this.Name);
        }

        /// <summary>
        /// Overrides the ToString method returning the Name
        /// property of the actual Component.
        /// </summary>
        /// <returns></returns>
        public override string ToString()
        {
            return Name;
        }
        
        #endregion
        #endregion


    }


    public abstract class ComponentManager
    {
        #region fields

        /// <summary>
        /// List<Component>
        /// List of all Components defined by components.config, constructed
        /// thanks to ParseComponent.
        /// </summary>
        public List<Component> ComponentsToBeLoaded;

        /// <summary>
        /// List<Group>
        /// </summary>
        public List<Group> Groups;

        #endregion

        #region init

        protected ComponentManager(XmlDocument doc, string componentNodesXPath)
            : this(doc, componentNodesXPath, string.Empty)
        { }

        protected ComponentManager(XmlDocument doc, string componentNodesXPath, string groupNodesXPath)
        {
            ComponentsToBeLoaded = new List<Component>();
            Groups = new List<Group>();

            XmlNodeList mdlsNodesList = doc.SelectNodes(componentNodesXPath);
            if (mdlsNodesList == null || mdlsNodesList.Count == 0)
                return;

            foreach (XmlNode mdlsNode in mdlsNodesList)
            {
                Component plugin = Component.ParseComponent(mdlsNode);
                ComponentsToBeLoaded.Add(plugin);
            }

            if (string.IsNullOrEmpty(groupNodesXPath))
                return;

            XmlNodeList groupNodesList = doc.SelectNodes(groupNodesXPath);
            if (groupNodesList == null || groupNodesList.Count == 0)
                return;

            foreach (XmlNode node in groupNodesList)
            {
                Group group = Group.ParseComponent(node, ComponentsToBeLoaded);
                Groups.Add(group);
            }
        }

        public abstract void Dispose();

        #endregion
        /// <summary>
        /// Load the assembly of the named component
        /// </summary>
        /// <param name="name"></param>
        public bool LoadAssembly(string name, Core.Resources.BTResourceManager rm)
        {
            Component currentComponent = null;
            if (!GetComponentByName(name, out currentComponent))
                throw new Core.Exceptions.BTException(string.Format(rm.GetString("err.ComponentNotDefined"), name));

            string msg;
            try
            {
                GMReflectionHelper.LoadComponentAssembly(currentComponent);
                return true;
            }
            catch (Core.Exceptions.BTException bte)
            {
                msg = string.Format(Core.Resources.ErrorManager.GetErrorMessage(bte, rm, bte.ErrorEnumType), bte.Args);
                throw new Core.Exceptions.BTException(msg);
            }
        }

        //find the component assigned to the modulename
        public bool GetComponentByName(string name, out Component component)
        {
            component = null;
            //find the component assigned to the modulename
            Component item = ComponentsToBeLoaded.Find(delegate(Component c) { return c.Name.Equals(name); });
            
            if (item != null)
            {
                component = item;
                return true;
            }
            
            return false;
        }
    }
}
