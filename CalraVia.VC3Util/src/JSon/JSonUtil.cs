/*
 * Wraps Json.NET for parameter handling. One overload fills an object's only private instance
 * field from JSON, another parses JSON into a string dictionary, and the last serializes any
 * object.
 */
using System;
using System.Collections.Generic;
using System.Reflection;

using Newtonsoft.Json;

using CalraVia.Logger;

namespace CalraVia.VC3Util.JSon
{
    public class JSonUtil
    {
        public object DeserializeParams(object targetInstance, string jsonParams)
        {
            FieldInfo[] result = targetInstance.GetType().GetFields(BindingFlags.NonPublic | BindingFlags.Instance);
            // Any count other than one returns null without touching the target, so adding a
            // second private field stops this overload from working.
            if (result.Length != 1)
                return null; //we expect one field only as parameter container            

            object fieldVal = JsonConvert.DeserializeObject(jsonParams, result[0].FieldType);
            
            result[0].SetValue(targetInstance, fieldVal);            
            return targetInstance;
        }

        public Dictionary<string, string> DeserializeParams(string jsonParams)
        {
            // The JSON literal null yields a null dictionary.
            Dictionary<string, string> jsonDict = JsonConvert.DeserializeObject<Dictionary<string, string>>(jsonParams);

            return jsonDict;
        }

        public String SerializeParams(object jsonParams)
        {
            string retVal;
            retVal = JsonConvert.SerializeObject(jsonParams);
            
            return retVal;
        }
    }
}
