/*
 * Base class for every parameter leaf. It holds the value text, the content that decides its type,
 * the XPath parts that locate it in the project XML, and edit-state flags. The Value setter
 * records the previous value and normalises new text according to the content type. SilentSetValue
 * and AddResEnumToValue write the backing field directly and skip both steps. TranslateValue
 * rebuilds the shown value from a localization key, or from the raw value given to SetRawValue,
 * then adds the sign from SetSign and a unit key. IncrementValue steps a list value on to the next
 * entry.
 */
using System;
using System.Collections.Generic;
using System.Text;

using CalraVia.GalviVex.Localization;
using CalraVia.GalviVex.Managers;
using CalraVia.GalviVex.Utility;
using System.ComponentModel;
using CalraVia.Core;
using CalraVia.Core.Validation.ProjectsValidity;
using CalraVia.Core.XML; 

namespace CalraVia.GalviVex.Model
{
    /// <summary>
    /// Abstract class that implements the leaf of the parameters tree.
    /// Each leaf will be a class descendent of this.
    /// </summary>
    internal abstract class ModelEntity
    {
        internal ModelEntity()
        {
            ReadOnly = false;
            Mandatory = false;
            Modified = false;
            Enabled = true;
            Visible = true;
            ParameterStatus = EntityStatus.Ok;
            Dir = null;
            DataSource = null;
            FatherDataSource = null;

            ValueKey = null;
        }

        /// <summary>
        /// Starts empty rather than null, so reading Value before any assignment gives "".
        /// </summary>
        private string _value = "";
        private string _previousValue;

        // Variables used to store intermediate values
        private string _rawValue;
        /// <summary>
        /// Only "-" has an effect: TranslateValue then puts a minus sign in front of the value.
        /// </summary>
        private string _sign;

        internal virtual string GetAbsolutePath()
        {
			
            // There are four cases. With neither father nor data source, the path is the leaf
            // alone. With one of them it is "X/leaf", and with both it is "Father/Data/leaf". Each
            // goes through XMLParser.FormatXPath, except an empty leaf, which is returned
            // unchanged.
            if (String.IsNullOrEmpty(FatherDataSource) &&
                String.IsNullOrEmpty(DataSource))
			{
                if (!String.IsNullOrEmpty(Content.RelativeLeaf))
                {
                    return XMLParser.FormatXPath(Content.RelativeLeaf);
                }
                else 
                {
                    return Content.RelativeLeaf;
                }
			}

            if (String.IsNullOrEmpty(FatherDataSource))
            {
                return XMLParser.FormatXPath(String.Format("{0}/{1}", DataSource, Content.RelativeLeaf));
            }

            if (String.IsNullOrEmpty(DataSource))
            {
                return XMLParser.FormatXPath(String.Format("{0}/{1}", FatherDataSource, Content.RelativeLeaf));
            }

            return XMLParser.FormatXPath(String.Format("{0}/{1}/{2}", FatherDataSource, DataSource, Content.RelativeLeaf));
        }

        internal Content Content { get; set; }
        internal string Dir { get; set; }
        internal string Pid { get; set; }
        internal string DataSource { get; set; }
        internal string RelativeLeaf { get; set; }
        internal string FatherDataSource { get; set; }
        internal int Order { get; set; }
        internal bool ReadOnly { get; set; }
        internal bool Mandatory { get; set; }
        internal bool Modified { get; set; }
        internal bool Enabled { get; set; }
        internal bool Visible { get; set; }
        internal EntityStatus ParameterStatus { get; set; }
        internal ValidityItem FormalValidity { get; set; }
        internal bool? ModifiedMem { get; set; }

        internal bool IsPlugin()
        {
            return (Content != null) && (Content.Type == ModelEntityType.Plugin);
        }
         
        internal bool IsResString()
        {
            return (Content != null) && (Content.Type == ModelEntityType.ResString);
        }

        internal String GetDescription()
        {
            return Content.GetDescription();
        }

        internal String GetComment()
        {
            return Content.GetComment();
        }

        internal bool HasToBeLocalizad()
        {
            return Content.Type == ModelEntityType.String;
        }

        internal bool IncrementValue()
        {
            try
            {
                ListContent listData = Content as ListContent;
                // Only list content with at least one item can be stepped; other content returns
                // false.
                if (((listData != null) && (listData.List != null)) && (listData.List.Count != 0))
                {
                    string str = Value;

                    string nv = null;
                    int count = listData.List.Count;
                    int i = 0;
                    while (i < count)
                    {
                        if (listData.List[i].Value.Equals(str))
                        {
                            // Wraps from the last item to the first: with values "a", "b", "c",
                            // the current value "c" becomes "a".
                            if (i != (count - 1))
                            {
                                nv = listData.List[i + 1].Value;
                            }
                            else
                            {
                                nv = listData.List[0].Value;
                            }
                            break;
                        }
                        i++;
                    }

                    // If the current value is not in the list, Value stays unchanged and the
                    // method returns false.
                    if (nv == null)
                    {
                        return false;
                    }

                    Value = nv;
                    return true;
                }
                return false;
            }
            catch
            {
                // Any exception while stepping is reported as false.
                return false;
            }
        }

        // Proprietà per verificare se il valore di un entità è localizzabile o meno
        private bool IsValueLocalizable()
        {
            // List content is excluded even when ValueKey is set.
            return (!String.IsNullOrEmpty(ValueKey) && !(Content is ListContent));
        }

        // Metodo per la traduzione del valore
        internal void TranslateValue()
        {
            String newValue;
            if (IsValueLocalizable()) // E' localizzabile
            {
                newValue = Localize.GetString(ValueKey);
            }
            else
            {
                // Falls back to the value stored by SetRawValue, which may be null.
                newValue = _rawValue;
            }
            if (_sign == "-")
            {
                newValue = String.Format("-{0}", newValue);
            }

            // For example, raw "5", sign "-" and a unit key give "-5 " followed by the localized
            // unit.
            if (!String.IsNullOrEmpty(UnitKey)) // Unità di misura
            {
                newValue = String.Format("{0} {1}", 
                                         newValue,
                                         Localize.GetString(UnitKey));
            }
            // A null result keeps the current value. The assignment goes through the setter, so
            // for an Int entity "-5" is normalised, while "-5" plus a unit fails to parse and is
            // kept as is.
            if (newValue != null) Value = newValue;
        }

        #region Properties
        [TypeConverter(typeof(GalviVex.StaticGrid.Converter.ParamsMgrConverter))]
        public string Value
        {
            get
            {
                return _value;
            }
            set
            {
                // If the previous value is the fixed default and the new value differs from it,
                // the new value itself becomes the previous value. Otherwise a change pushes the
                // old value into _previousValue. For example, with default "D" recorded as
                // previous, setting "X" makes PreviousValue "X".
                if ((Content != null) && (value != Content.DefValFixed) && (_previousValue == Content.DefValFixed))
                    _previousValue = value;
                else
                    if (value != _value)
                        _previousValue = _value;

                // Se si inserisce la stringa vuota da associare a nessun campo...
                if ((value.Trim().Equals("")) && (!Mandatory))
                {
                    _value = value;
                    return;
                }
                string newvalue = value;
                int result;
                switch (Content.Type)
                {
                    case ModelEntityType.ResString:
                        // A resource string equal to the fixed default is stored as its localized
                        // text.
                        if (value == (Content.GetFixedDefaultValue()))
                        {
                            newvalue = Localize.GetString(value);
                        }
                        break;
                    case ModelEntityType.Int:
                        // Integer text is reformatted, so "007" becomes "7"; text that does not
                        // parse is kept as is. TrackBar and other types are stored unchanged.
                        newvalue = Int32.TryParse(value, out result) ? result.ToString() : value;
                        break;
                    case ModelEntityType.NumericRange:
                        newvalue = Int32.TryParse(value, out result) ? result.ToString() : value;
                        break;
                    case ModelEntityType.TrackBar:    
                        break;
                }
                _value = newvalue;
            }
        }
        internal string ValueKey { get; set; }
        internal string UnitKey { get; set; }
        #endregion

        #region Methods

        internal void SetRawValue(string rv)
        {
            _rawValue = rv;
        }
        internal void SetSign(string s)
        {
            _sign = s;
        }
        
        internal void AddResEnumToValue(int enumValue)
        {
            // Appends to the backing field, so neither normalisation nor previous-value tracking
            // happens.
            _value += (" " + enumValue.ToString());
        }

        internal void SilentSetValue(string v)
        {
            // Writes the backing field without changing PreviousValue and without normalising.
            _value = v;
        }

        public string PreviousValue
        {
            get{ return _previousValue; }
        }
        #endregion
    }
}
