using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows.Forms;
using System.Xml;

using CalraVia.Core.Exceptions;

using CalraVia.GUI.Template.v2;

using CalraVia.SDC.Localization;
using CalraVia.SDC.Model;

namespace CalraVia.SDC.Utility
{
    /// <summary>
    /// This class is used to define some general tool for the SDC world
    /// </summary>
    internal class SDCUtility
    {
        // Constants Section
        // ---------------------------------------------
        private const string _sdcXMLPixel = "px";
        private const string _sdcXMLPercentuage = "%";
        // ---------------------------------------------

        /// <summary>
        /// This method retrieve the WidthType and integer value from a xml formatted string
        /// </summary>
        /// <param name="stringWidth">Input string</param>
        /// <param name="width">out width value</param>
        /// <exception cref="BTException">
        /// Exception if the string was not correctly formatted
        /// </exception>
        /// <returns>Width type retrieved</returns>
        internal static WidthType GetWidthAndType(string stringWidth, out int width)
        {
            if (stringWidth.EndsWith(_sdcXMLPixel) && int.TryParse(stringWidth.Replace(_sdcXMLPixel, string.Empty), out width))
            {
                return WidthType.Fixed;
            }
            else if (stringWidth.EndsWith(_sdcXMLPercentuage) && int.TryParse(stringWidth.Replace(_sdcXMLPercentuage, string.Empty), out width))
            {
                return WidthType.Percentage;
            }
            else
            {
                throw new BTException(string.Format(Localize.GetString("err.WidthNotCorrect"), stringWidth));
            }
        }

        /// <summary>
        /// This is the instance of the CalraVia.GUI.Template.v2.BTThemeParser
        /// </summary>
        internal static BTThemeParser Tp
        {
            get;
            set;
        }


        /// <summary>
        /// Get the step from the step index. This method returns the first occurence of the proper Step, otherwise null.
        /// </summary>
        /// <param name="index">Step index</param>
        /// <param name="stepList">List of step retrieved from the Configuration file</param>
        /// <returns>The step if found, null otherwise.</returns>
        internal static Step GetStepFromIndex(int index, List<Step> stepList)
        {
            var foundStepCollection = from step in stepList where step.Index == index select step;
            var list = foundStepCollection.ToList<Step>();

            if (list.Count > 0)
            {
                return list[0];
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Get the step instance from its relative position value
        /// </summary>
        /// <param name="pos">The step position value</param>
        /// <param name="stepList">The step collection</param>
        /// <returns>The required step instance. Null if not exist.</returns>
        internal static Step GetStepFromPosition(int pos, List<Step> stepList)
        {
            var foundStep = from s in stepList where s.Position == pos select s;
            return foundStep.FirstOrDefault<Step>();
        }

        /// <summary>
        /// This method merge the ht2 in ht1
        /// </summary>
        /// <param name="ht1">Destination HashTable</param>
        /// <param name="ht2">Source HashTable</param>
        /// <returns>The the merged HashTable</returns>
        internal static Hashtable MergeLeafDescriptionHashtable(Hashtable ht1, Hashtable ht2)
        {
            Hashtable retValue = ht1;

            if (ht2 != null)
            {
                foreach (DictionaryEntry sourceitem in ht2)
                {
                    if (retValue.ContainsKey(sourceitem.Key))
                    {
                        (retValue[sourceitem.Key] as List<string>).AddRange((sourceitem.Value as List<string>));
                    }
                    else
                    {
                        retValue.Add(sourceitem.Key, sourceitem.Value);
                    }
                }
            }

            return retValue;
        }

        /// <summary>
        /// This method convert from WidthType enum to SizeType Enum
        /// </summary>
        /// <param name="widthType">WithType Enum</param>
        /// <returns>SizeType Enum equivalent</returns>
        internal static SizeType GetSizeType(WidthType widthType)
        {
            switch (widthType)
            {
                case WidthType.Percentage:
                    {
                        return SizeType.Percent;
                    }

                default:
                    {
                        return SizeType.Absolute;
                    }
            }
        }

        /// <summary>
        /// Retrieve the all used Rids of the sampled project
        /// </summary>
        /// <remarks>
        /// This method will be deprecated when the xml check will be completed with the duplicated id check
        /// </remarks>
        /// <param name="project">Original project where search the rids</param>
        /// <returns>The rid list</returns>
        internal static List<string> RetrieveUsedRids(XmlDocument project)
        {
            List<string> returnVal = new List<string>();

            if (project == null)
            {
                return returnVal;
            }

            string xmpath = string.Format("//item[@{0}]", SDCConstants.SDC_XML_ID);
            XmlNodeList ids = project.SelectNodes(xmpath);

            if (ids == null)
            {
                return returnVal;
            }

            foreach (XmlNode node in ids)
            {
                returnVal.Add(node.Attributes[SDCConstants.SDC_XML_ID].Value);
            }

            return returnVal;
        }
    }
}
