/*
 * Loads vc3_json_error_codes.txt into a singleton and maps numeric error codes to their text.
 * Static fields initialize in declaration order, so _props and _logger exist before the
 * constructor for _instance uses _logger. GetErrorCode pads the number to four digits, so 7
 * becomes "0007", and that string is the lookup key. A code that is not in the file throws from
 * the loader.
 */
using System;
using CalraVia.Logger;
using System.Reflection;
using CalraVia.VC3Util.Configuration;

namespace CalraVia.VC3Util.JSon
{
    public sealed class JSonErrorCodes
    {
        private static VC3Properties _props = VC3Properties.Instance;
        private static VC3Logger _logger = new VC3Logger(Assembly.GetExecutingAssembly(), _props.LogPath, _props.LogIsActive, false);
        
        private static readonly JSonErrorCodes _instance = new JSonErrorCodes();
        private const string _configFile = "vc3_json_error_codes.txt"; 
        private LoadConfigurationFile _configLoader;
        
        private JSonErrorCodes()
        {
            _configLoader = new LoadConfigurationFile(_logger); 
            _configLoader.LoadValues(_configFile);
        }

        public static JSonErrorCodes Instance
        {      
            get {
                return _instance;
            }
        }

        public string GetErrorCode(int key)
        {
           return String.Format("{0:0000}", key);
        }
        
        public string GetErrorValue(int key)
        {
            return _configLoader.GetValue(GetErrorCode(key));
        }        
    }
}
