using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using CalraVia.Core.Exceptions;

namespace CalraVia.Core.Reflection
{
    /// <summary>
    /// Loads component assemblies under a name and creates their objects by type name.
    /// </summary>
    public partial class ReflectionHelper
    {
        readonly Dictionary<string, Assembly> _assemblies = new Dictionary<string, Assembly>();

        /// <summary>
        /// Loads the assembly at path under the component name. A missing file raises a
        /// BTException with code BTExceptionCodes.FileNotFound (2).
        /// </summary>
        public void AddAssembly(string path, string componentName)
        {
            if (!File.Exists(path))
                throw new BTException(BTExceptionCodes.FileNotFound);
            lock (_assemblies)
                _assemblies[componentName] = Assembly.LoadFrom(path);
        }

        /// <summary>
        /// Creates an object of the type objectName (full name) of the component's assembly,
        /// calling the constructor (public or not) that fits the parameters.
        /// </summary>
        public bool LoadComponent(string componentName, string objectName, object[] parameters, out object loadedObject, out Exception raisedException, bool xmlIsolated)
        {
            loadedObject = null;
            raisedException = null;
            try
            {
                Assembly assembly;
                lock (_assemblies)
                    if (!_assemblies.TryGetValue(componentName, out assembly))
                        throw new BTException((int)BTExceptionCodes.FileNotFound, componentName);
                Type type = assembly.GetType(objectName, true);
                loadedObject = Activator.CreateInstance(type, BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic, null, parameters, null);
                return true;
            }
            catch (Exception ex)
            {
                raisedException = ex is TargetInvocationException && ex.InnerException != null ? ex.InnerException : ex;
                return false;
            }
        }

        /// <summary>Sets the named property of obj (public or not) to value.</summary>
        public static void SetProperty(object obj, string propertyName, object value)
        {
            PropertyInfo property = obj.GetType().GetProperty(propertyName, BindingFlags.Instance | BindingFlags.Public | BindingFlags.NonPublic);
            if (property == null)
                throw new BTException(string.Format("Property {0} not found on {1}", propertyName, obj.GetType().FullName));
            property.SetValue(obj, value, null);
        }
    }
}
