/*
 * Provides one process-wide instance that loads vc3_config.txt once, when the type is first
 * initialized, and answers property lookups from it. The file name is relative, so it resolves
 * against the current working directory. A missing key throws from the loader. The bool and int
 * variants convert with Convert, so text that is not a valid boolean or integer throws
 * FormatException.
 */
using System;
using CalraVia.Logger;
namespace CalraVia.VC3Util.Configuration
{
    public sealed class VC3Properties
    {

        private static readonly VC3Properties _instance = new VC3Properties();
        private const string _configFile = "vc3_config.txt"; 
        private LoadConfigurationFile _configLoader;
        //Added because in future may be get from configuration file
        public string BasePath
        {
            get;
            set;
        }         
        public string LogPath
        {
            get;
            set;
        }
        public Boolean LogIsActive
        {
            get;
            set;
        }
        private VC3Logger _logger = new VC3Logger(null, null, false, false);
        private VC3Properties()
        {
            _configLoader = new LoadConfigurationFile(_logger); 
            _configLoader.LoadValues(_configFile);
        }

        public static VC3Properties Instance
        {      
            get {
                return _instance;
            }
        }
        
        public string GetProperty(string key)
        {
            return _configLoader.GetValue(key);
        }

        public Boolean GetPropertyAsBool(string key)
        {         
            return Convert.ToBoolean(_configLoader.GetValue(key));
        }

        public int GetPropertyAsInt(string key)
        {
            return Convert.ToInt32(_configLoader.GetValue(key));
        }        

        /// <summary>
        /// The arguments come in key, prefix order, which is the reverse of the loader's
        /// GetValue(prefix, key).
        /// </summary>
        public string GetProperty(string key,string prefix)
        {
            return _configLoader.GetValue(prefix, key);
        }        
    }
}
