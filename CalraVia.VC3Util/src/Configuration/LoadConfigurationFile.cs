/*
 * Reads a text file of key=value lines into a dictionary and answers lookups from it, optionally
 * joining a prefix and a name with an underscore. LoadValues must run before GetValue, since the
 * dictionary is only created there, and each call replaces the earlier contents. A missing key is
 * logged as fatal and rethrown as a general Exception that wraps the KeyNotFoundException.
 */
using System;
using System.IO;
using System.Collections.Generic;
using CalraVia.Logger;
namespace CalraVia.VC3Util.Configuration
{
    public class LoadConfigurationFile
    {
        private const char BLANK = ' ';
        private const string COMMENT = "#";
        private const string KEY_SEPARATOR = "_";  
        private char[] SEPARATOR = { '=' };
        private Dictionary<string,string> _dictKeyValue;
        private VC3Logger _logger;

        public LoadConfigurationFile(VC3Logger logger)
        {
            _logger = logger; 
        }

        public void LoadValues(string fullInputFilePath)
        {
            _logger.Debug("LoadValues", "Full Input File Path --> " + fullInputFilePath);
            _dictKeyValue = new Dictionary<String, String>();
            foreach (string item in File.ReadAllLines(fullInputFilePath))
            {
                //It is not a blank line neither a comment
                if ((!item.TrimStart(BLANK).Equals(string.Empty)) && (!item.TrimStart(BLANK).StartsWith(COMMENT)))
                {
                    // The split happens at the first '=' only, so a value may itself contain '='.
                    // Keys are not trimmed, so "a = b" stores the key "a ". A line with no '='
                    // yields one element and reading index 1 throws, and a repeated key makes Add
                    // throw.
                    string[] KeyAndValue = item.Split(SEPARATOR, 2);
                    _dictKeyValue.Add(KeyAndValue[0], KeyAndValue[1]); //Save the key and the value
                }
            }

            foreach (KeyValuePair<string, string> Element in _dictKeyValue)
            {
                _logger.Debug("LoadValues", "Loaded Element --> key: " + Element.Key + " - value: " + Element.Value);
            }
        }

        public string GetValue(string prefix, string keyName)
        {         
            string rv = null;
            string key; 
            // With prefix "db" and name "OpenPath" the key is "db_OpenPath"; a null prefix uses
            // the name alone.
            key = (prefix == null) ? keyName : prefix + KEY_SEPARATOR + keyName;             
            try
            {
                rv = _dictKeyValue[key];
            }
            catch (KeyNotFoundException knfe)
            {
                string msg = String.Format("Key not found {0}", key);
                _logger.Fatal("GetValue", msg);
                throw new Exception(msg, knfe);
            }
            return rv;
        }

        public string GetValue(string keyName) 
        {
            return GetValue(null,keyName); 
        }
    }
}
