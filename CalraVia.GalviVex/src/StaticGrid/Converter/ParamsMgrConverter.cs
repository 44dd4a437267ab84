/*
 * Converts parameter values between their stored form and the text a property grid shows, choosing
 * the rule by the Content.Type of the Parameter in context.Instance. ConvertTo turns stored values
 * into display text: list item Text, localized tag, plugin description or scaled track bar text.
 * ConvertFrom maps edited text back to the stored value. The standard-values members offer the
 * item Values of list-type parameters as drop-down choices. Both conversion directions accept any
 * type and return the input unchanged (as text in ConvertTo) when no rule or match applies.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using CalraVia.GalviVex.Localization;
using CalraVia.GalviVex.Model;

namespace CalraVia.GalviVex.StaticGrid.Converter
{
    public class ParamsMgrConverter : TypeConverter
    {
        #region Overrides of Converters

        /// <summary>
        /// Reports every source type as convertible. The lookups in ConvertFrom work on
        /// value.ToString().
        /// </summary>
        public override bool CanConvertFrom(ITypeDescriptorContext context, Type sourceType)
        {
            return true;
        }
        /// <summary>
        /// Expects context.Instance to be a Parameter.
        /// </summary>
        public override object ConvertFrom(ITypeDescriptorContext context, System.Globalization.CultureInfo culture, object value)
        {
            Parameter par = context.Instance as Parameter;
            object retVal = value;
            if (par.Content.Type == ModelEntityType.TrackBar)
            {
                Console.WriteLine("[ParamsMgrConverter][ConvertFrom] IN  = {0}", retVal);
                if ((par.Content as TrackBarContent).TrackBarIsPercentage)
                {
                    retVal = retVal.ToString().Replace("%", "");
                }
                // The text is parsed as a float, divided by TrackBarTextValueRatio and truncated
                // toward zero by the int cast. For example, "50%" with ratio 0.5 gives 50 / 0.5 =
                // 100, returned as "100". "7" with ratio 2 gives 3.5, which becomes "3".
                retVal = ((Int32)(Single.Parse(retVal.ToString()) / (par.Content as TrackBarContent).TrackBarTextValueRatio)).ToString();
                Console.WriteLine("[ParamsMgrConverter][ConvertFrom] OUT = {0}", retVal);
                return retVal;
            }
            else if (par.Content.Type == ModelEntityType.TagList)
            {
                String txtVal = value.ToString();
                // The edited text is compared with each item's localized Tag. The first match
                // yields that item's Value, and with no match the value is returned unchanged.
                foreach (ListItem item in (par.Content as ListContent).List)
                {
                    if (txtVal.Equals(Localize.GetString(item.Tag)))
                    {
                        retVal = item.Value;
                        break;
                    }
                }
                return retVal;
            }
            else if (par.Content.Type == ModelEntityType.NumericList
                  || par.Content.Type == ModelEntityType.List)
            {
                ListContent lc = par.Content as ListContent;
                // Same lookup as for tag lists, but against each item's Text, for plain and
                // numeric lists.
                foreach (ListItem item in lc.List)
                {
                    if (value.ToString().Equals(item.Text))
                    {
                        retVal = item.Value;
                        break;
                    }
                }
                return retVal;
            }
            return retVal;
        }

        public override bool CanConvertTo(ITypeDescriptorContext context, Type destinationType)
        {
            return true;
        }

        /// <summary>
        /// A null value becomes an empty string. Without a Parameter instance, the value's text is
        /// returned as is.
        /// </summary>
        public override object ConvertTo(ITypeDescriptorContext context, System.Globalization.CultureInfo culture, object value, Type destinationType)
        {
            String retVal = String.Empty;
            if (null != value)
            {
                retVal = value.ToString();
            }
            Parameter par = context.Instance as Parameter;            
            if (null == par)
            {
                return retVal;
            }
            switch (par.Content.Type)
            {
                case ModelEntityType.Undefined:
                case ModelEntityType.Int:
                case ModelEntityType.Float:
                case ModelEntityType.String:
                case ModelEntityType.Date:
                case ModelEntityType.Time:
                case ModelEntityType.DateTime:
                case ModelEntityType.PwdOpen:
                case ModelEntityType.NumericRange:
                case ModelEntityType.Counter:
                    // These types show the stored text directly.
                    return retVal;
                case ModelEntityType.ResString:
                    // Only a value equal to the content's fixed default is localized. Any other
                    // value falls through to the final return as plain text.
                    if ((par.Content.GetFixedDefaultValue()).Equals(retVal))
                    {
                        return Localize.GetString(retVal);
                    }
                    break;
                case ModelEntityType.TagList:
                    // Reverse of the ConvertFrom tag lookup: a matching item Value is shown as its
                    // localized Tag.
                    foreach (ListItem item in (par.Content as ListContent).List)
                    {
                        if (retVal.Equals(item.Value))
                        {
                            retVal = Localize.GetString(item.Tag);
                            break;
                        }
                    }                    
                    return retVal;
                case ModelEntityType.List:
                case ModelEntityType.NumericList:
                    foreach (ListItem item in (par.Content as ListContent).List)
                    {
                        if (retVal.Equals(item.Value))
                        {
                            retVal = item.Text;
                            break;
                        }
                    }                    
                    return retVal;
                // Shows the plugin's description, or empty text when no plugin is set. Content
                // that is not a PluginContent falls through to the plain text.
                case ModelEntityType.Plugin:
                    if (par.Content is PluginContent)
                    {
                        if (null != (par.Content as PluginContent).Plugin)
                        {
                            return (par.Content as PluginContent).Plugin.GetDescription();
                        }
                        else
                        {
                            return String.Empty;
                        }
                    }
                    break;
                case ModelEntityType.TrackBar:
                    Console.WriteLine("[ParamsMgrConverter][ConvertTo] IN  = {0}", retVal);
                    String trackString = String.Empty;
                    // Inverse of the ConvertFrom scaling. A stored "100" with ratio 0.5 becomes
                    // 50, shown as "50%" when the content is a percentage and as "50" otherwise.
                    Int32 trackVal = (Int32)(Single.Parse(retVal) * (par.Content as TrackBarContent).TrackBarTextValueRatio);
                    if ((par.Content as TrackBarContent).TrackBarIsPercentage)
                    {
                        trackString = String.Format("{0}%", trackVal); 
                    }
                    else 
                    {
                        trackString = trackVal.ToString();
                    }
                    Console.WriteLine("[ParamsMgrConverter][ConvertTo] OUT = {0}", trackString);
                    return trackString;
            }
            return retVal;
        }

        /// <summary>
        /// Only List, TagList and NumericList parameters offer a drop-down. A null instance or any
        /// other type does not.
        /// </summary>
        public override bool GetStandardValuesSupported(ITypeDescriptorContext context)
        {
            if (null == context.Instance)
            {
                return false;
            }
            Parameter par = context.Instance as Parameter;
            switch (par.Content.Type)
            {
                case ModelEntityType.Int:
                case ModelEntityType.Float:
                case ModelEntityType.String:
                case ModelEntityType.Date:
                case ModelEntityType.Time:
                case ModelEntityType.DateTime:
                case ModelEntityType.PwdOpen:                    
                case ModelEntityType.Plugin:
                case ModelEntityType.NumericRange:
                case ModelEntityType.TrackBar:
                case ModelEntityType.Counter:
                    return false;
                case ModelEntityType.List:
                case ModelEntityType.TagList:
                case ModelEntityType.NumericList:
                    return true;
                default:                    
                    return false;
            }
        }

        /// <summary>
        /// Returns the stored item Values in list order, or null for a null instance or a non-list
        /// type. ConvertTo is what maps each Value to its Text or localized Tag.
        /// </summary>
        public override StandardValuesCollection GetStandardValues(ITypeDescriptorContext context)
        {
            if (null == context.Instance)
            {
                return null;
            }
            Parameter par = context.Instance as Parameter;
            List<Object> list;
            switch (par.Content.Type)
            {
                case ModelEntityType.List:
                case ModelEntityType.TagList:
                case ModelEntityType.NumericList:
                    list = new List<Object> ();
                    foreach (ListItem item in (par.Content as ListContent).List)
                    {
                        list.Add (item.Value);
                    }
                    return new TypeConverter.StandardValuesCollection (list.ToArray ());
                default:
                    return null;

            }
        }
        
        #endregion

    }
}
