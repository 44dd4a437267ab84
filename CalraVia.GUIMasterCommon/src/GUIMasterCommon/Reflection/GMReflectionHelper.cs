using System;
using System.IO;
using System.Reflection;
using CalraVia.Core;
using CalraVia.Core.Exceptions;
using CalraVia.Core.Reflection;

namespace CalraVia.GUIMasterCommon.Reflection
{
    /// <summary>
    /// Loads component assemblies and instantiates their objects.
    /// </summary>
    public class GMReflectionHelper
    {
        #region fields

        static readonly ReflectionHelper _assembliesHelper = new ReflectionHelper();

        #region LoadComponentAssembly

        /// <summary>
        /// Load the specified plugin in the running AppDomain
        /// </summary>
        /// <param name="component">Plugin to load</param>
        public static bool LoadComponentAssembly(Component component)
        {
            try
            {
                string executingAssemblyPath = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
                string componentPath = Path.Combine(executingAssemblyPath, component.Path);

                try
                {
                    _assembliesHelper.AddAssembly(componentPath, component.Name);
                }
                catch (Exception exc)
                {
                    if (exc is CalraVia.Core.Exceptions.BTException)
                    {
                        CalraVia.Core.Exceptions.BTException tmp = exc as CalraVia.Core.Exceptions.BTException;
                        if (tmp.ErrorCode == 2)
                            throw new BTException((int)ErrorCodes.FileNotFound, component.Name, componentPath);
                    }
                    throw;
                }
                return true;
            }
            catch (Exception exc)
            {
                if (exc is BTException)
                    throw;

                throw new BTException((int)ErrorCodes.UnableLoadComponent, component.Name);
            }
        }

        #endregion

        #region load using specified loader

        /// <summary>
        /// Loads the specified component name and instatiate an object
        /// named with the objectName parameter. If not exist returns false.
        /// If xmlIsolated is true the object is the configuration
        /// localized related to xmlIsolated.xml file, otherwise it is the
        /// default configuration slice on the current xml.
        /// </summary>
        /// <param name="componentName">The component name</param>
        /// <param name="objectName">The Object name</param>
        /// <param name="parameters">Parameters to pass to (if any) the 
        /// special constructor.</param>
        /// <returns>The named object instance</returns>
        public static bool LoadComponent(string componentName, string objectName, object[] parameters, out object loadedObject, out System.Exception raisedException, bool xmlIsolated)
        {
            return _assembliesHelper.LoadComponent(componentName, objectName, parameters, out loadedObject, out raisedException, xmlIsolated);
        }


        #endregion

        #endregion
    }
}
