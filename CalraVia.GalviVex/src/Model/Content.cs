/*
 * Describes how a model entity's content is tagged, validated and given a default value, and
 * computes that default for a new entity. Subclasses supply Clone and reuse CloneCommonFields for
 * the shared fields. GetDefaultValue resolves a numeric range, where each bound is either literal
 * text or a key looked up through the static GetProjectLeafVal event. It then gathers the integers
 * already used in configured columns of the other grid entities and picks a free number inside or
 * outside the range. Failures are raised as BTException with localized messages, and MessageBox
 * notices appear only when showMsg is true.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Linq;
using CalraVia.Core.Exceptions;
using CalraVia.GalviVex.Localization;

namespace CalraVia.GalviVex.Model
{
	internal abstract class Content
	{
        /// <summary>
        /// Backing delegate shared by all Content instances; GetDefaultValue invokes it directly
        /// with a key and expects the looked-up value back as text.
        /// </summary>
        private static XmlProjectLeafValCallback GetProjectLeafValCallback;
        internal static event XmlProjectLeafValCallback GetProjectLeafVal
        {
            // Lock-free subscribe: combine with the current delegate and publish only if the field
            // still holds the value that was read; if another thread changed it in between,
            // CompareExchange returns a different delegate and the loop retries with the fresh
            // one.
            add
            {
                XmlProjectLeafValCallback initialValue;
                XmlProjectLeafValCallback assumedValue;
                do
                {
                    assumedValue = GetProjectLeafValCallback;
                    XmlProjectLeafValCallback newValue =
                       (XmlProjectLeafValCallback)System.Delegate.Combine(assumedValue, value);
                    initialValue = System.Threading.Interlocked.CompareExchange(
                                           ref GetProjectLeafValCallback, newValue, assumedValue);
                } while (initialValue != assumedValue);
            }
            // Same retry loop as add, using Delegate.Remove; removing a handler that is not
            // subscribed leaves the delegate unchanged.
            remove
            {
                XmlProjectLeafValCallback initialValue;
                XmlProjectLeafValCallback assumedValue;
                do
                {
                    assumedValue = GetProjectLeafValCallback;
                    XmlProjectLeafValCallback newValue =
                       (XmlProjectLeafValCallback)System.Delegate.Remove(assumedValue, value);
                    initialValue = System.Threading.Interlocked.CompareExchange(
                                           ref GetProjectLeafValCallback, newValue, assumedValue);
                } while (initialValue != assumedValue);
            }
        }

        internal ModelEntityType Type
		{
			get;
			set;
		}

        internal List<string> IdImgList
        {
            get;
            set;
        }

        internal string RegExp
        {
            get;
            set;
        }

        internal string RegExpMsg
        {
            get;
            set;
        }

        internal string Tag
		{
			get;
			set;
		}

		internal string TagComm
		{
			get;
			set;
		}

        internal string TagSuffix
        {
            get;
            set;
        }

        internal string TagSuffixFormat
        {
            get;
            set;
        }

        internal bool LocalizeTagSuffix
        {
            get;
            set;
        }

        internal bool LocalizeTag
		{
			get;
			set;
		}

		internal bool LocalizeTagComm
		{
			get;
			set;
		}

        /// <summary>
        /// Relative Leaf value to the base address.
        /// </summary>
        internal string RelativeLeaf
        {
            get;
            set;
        }

        /// <summary>
        /// Value makes GetDefaultValue return DefValFixed as is; Range, Min and Max make it compute
        /// a number from DefValRange and DefValCols.
        /// </summary>
        internal E_DefValModality DefValMode
        {
            get;
            set;
        }

        internal string DefValFixed
        {
            get;
            set;
        }

        /// <summary>
        /// Bounds and search direction used by the Range, Min and Max modes.
        /// </summary>
        internal ContentDefValRange DefValRange
        {
            get;
            set;
        }

        /// <summary>
        /// Columns of other grid entities whose integer values count as already taken when a
        /// default is computed.
        /// </summary>
        internal List<ContentDefValCol> DefValCols
        {
            get;
            set;
        }

		/// <summary>
		/// With these defaults the mode is Value and DefValFixed is empty, so GetDefaultValue
		/// returns an empty string until configured.
		/// </summary>
		internal Content()
		{           
            IdImgList = new List<string>();
            RegExp = string.Empty;
            RegExpMsg = string.Empty;
            RelativeLeaf = null;

            DefValMode = E_DefValModality.Value;
            DefValFixed = string.Empty;
            DefValRange = new ContentDefValRange();
            DefValCols = new List<ContentDefValCol>();
		}
        
        /// <summary>
        /// The subclasses shown build a new instance of their own type and fill it through
        /// CloneCommonFields.
        /// </summary>
        internal abstract Content Clone();

        /// <summary>
        /// Clone all the base fields
        /// </summary>
        /// <param name="targetContent">The content that has to store this value</param>
        protected void CloneCommonFields(Content targetContent)
        {
            // Type is not copied here, so each subclass sets it through its constructor or
            // directly. IdImgList is assigned by reference, so source and clone share one list
            // instance.
            targetContent.TagComm = this.TagComm;
            targetContent.IdImgList = this.IdImgList;
            targetContent.RegExp = this.RegExp;
            targetContent.RegExpMsg = this.RegExpMsg;
            targetContent.LocalizeTag = this.LocalizeTag;
            targetContent.LocalizeTagComm = this.LocalizeTagComm;
            targetContent.Tag = this.Tag;
            targetContent.TagSuffix = this.TagSuffix;
            targetContent.TagSuffixFormat = this.TagSuffixFormat;
            targetContent.LocalizeTagSuffix = this.LocalizeTagSuffix;
            targetContent.RelativeLeaf = this.RelativeLeaf;

            targetContent.DefValMode = this.DefValMode;
            targetContent.DefValFixed = this.DefValFixed;
            // ContentDefValRange.Clone writes into an existing object, so a fresh one is created
            // first and the clone does not share the source's range.
            targetContent.DefValRange = new ContentDefValRange();
            this.DefValRange.Clone(targetContent.DefValRange);
            // Each column gets its own copy, appended to the target's list that its constructor
            // created; columns the target already holds are kept.
            foreach (ContentDefValCol dv in this.DefValCols)
            {
                ContentDefValCol copyDv = new ContentDefValCol();
                dv.Clone(copyDv);
                targetContent.DefValCols.Add(copyDv);
            }
        }

        /// <summary>
        /// Passes showMsg false, so the min/max-order exception and all message boxes are
        /// suppressed; the other BTExceptions still occur.
        /// </summary>
        internal string GetDefaultValue(List<GridEntity> otherEntities)
        {
            return GetDefaultValue(otherEntities, false);
        }

        /// <summary>
        /// Resolves the range bounds, collects the values already used by otherEntities, then picks
        /// the result by DefValMode; outside Value mode the result is integer text, except an empty
        /// string for an unhandled mode.
        /// </summary>
        internal string GetDefaultValue(List<GridEntity> otherEntities, bool showMsg)
        {
            if (DefValMode == E_DefValModality.Value)
            {
                return DefValFixed;
            }                        

            int minVal = 0;
            int maxVal = 0;
            List<int> listVal = new List<int>();
            string minValAsString = string.Empty;
            // A Fix bound is the literal text in MinVal; a Tag bound treats MinVal as a key and
            // asks the GetProjectLeafVal handlers for its value. For any other bound type the text
            // stays empty.
            if (DefValRange.MinType == E_DefValRangeType.Fix)
            {
                minValAsString = DefValRange.MinVal;
            }
            else if (DefValRange.MinType == E_DefValRangeType.Tag)
            {
                try
                {
                    // Any exception from the handler, including the NullReferenceException raised
                    // when no handler is subscribed, becomes a BTException naming the key. With
                    // several handlers subscribed, the last one's return value is used.
                    minValAsString = GetProjectLeafValCallback(DefValRange.MinVal);
                }
                catch (Exception)
                {
                    throw new BTException(string.Format(Localize.GetString("err.NoDefValMinTag"), DefValRange.MinVal));
                }
            }

            bool result = int.TryParse(minValAsString, out minVal);
            // A parse failure throws only for Fix and Tag bounds; for any other bound type minVal
            // stays 0.
            if (!result)
            {
                if (DefValRange.MinType == E_DefValRangeType.Fix)
                {
                    throw new BTException(string.Format(Localize.GetString("err.XmlConfFile.DefValMinNotValid"), minValAsString));
                }
                else if (DefValRange.MinType == E_DefValRangeType.Tag)
                {
                    throw new BTException(string.Format(Localize.GetString("err.DefValMinNotValidTag"), minValAsString, DefValRange.MinVal));
                }
            }

            // The maximum bound is resolved and validated exactly like the minimum.
            string maxValAsString = string.Empty;
            if (DefValRange.MaxType == E_DefValRangeType.Fix)
            {
                maxValAsString = DefValRange.MaxVal;
            }
            else if (DefValRange.MaxType == E_DefValRangeType.Tag)
            {
                try
                {
                    maxValAsString = GetProjectLeafValCallback(DefValRange.MaxVal);
                }
                catch (Exception)
                {
                    throw new BTException(string.Format(Localize.GetString("err.NoDefValMaxTag"), DefValRange.MaxVal));
                }
            }
            
        	result = int.TryParse(maxValAsString, out maxVal);
            if (!result)
            {
            	if (DefValRange.MaxType == E_DefValRangeType.Fix)
            	{
            	    throw new BTException(string.Format(Localize.GetString("err.XmlConfFile.DefValMaxNotValid"), maxValAsString));
            	}
            	else if (DefValRange.MaxType == E_DefValRangeType.Tag)
            	{
            		throw new BTException(string.Format(Localize.GetString("err.DefValMaxNotValidTag"), maxValAsString, DefValRange.MaxVal));
            	}
            }
            
            // Reversed bounds only throw when showMsg is true; otherwise the computation continues
            // with minVal greater than maxVal.
            if (minVal > maxVal)
            {
            	if (showMsg)
            	{
            		throw new BTException(string.Format(Localize.GetString("err.DefValMinMaxCompare"), minVal, maxVal));
            	}
            }

            // Builds listVal, the distinct integers already in use: for each other entity and each
            // configured column, a Single column contributes one cell value and a Range column
            // every integer from its low to its high cell.
            foreach (GridEntity ge in otherEntities)
            {
                foreach (ContentDefValCol dv in DefValCols)
                {
                    //Single mode
                    if (dv.Mode == E_DefValColMode.Single)
                    {
                        bool found = false;
                        foreach (GridCellEntity gce in ge.Entities)
                        {
                            if (gce.Key == dv.Key)
                            {
                                found = true;

                                // Single mode reads the cell's Value, while Range mode below reads
                                // GetDisplayedText.
                                string val = gce.Value;
                                int valInt = 0;
                                bool resultParse = int.TryParse(val, out valInt);
                                if (!resultParse)
                                {
                                    throw new BTException(string.Format(Localize.GetString("err.DefValNotValid"), val, dv.Key));
                                }

                                if (!listVal.Contains(valInt))
                                {
                                    listVal.Add(valInt);
                                }

                                // Only the first cell with a matching key is used.
                                break;
                            }
                        }

                        // Every entity must contain every configured column, or the whole
                        // computation fails.
                        if (!found)
                        {
                            throw new BTException(string.Format(Localize.GetString("err.DefValNotFoundCol"), dv.Key));
                        }
                    }
                    //Range mode. Add every number in the range.
                    else if (dv.Mode == E_DefValColMode.Range)
                    {
                        bool foundLow = false;
                        bool foundHigh = false;
                        int valIntLow = 0;
                        int valIntHigh = 0;
                        foreach (GridCellEntity gce in ge.Entities)
                        {
                            if (gce.Key == dv.Low_Key)
                            {
                                foundLow = true;

                                string valLow = gce.GetDisplayedText();
                                bool resultParse = int.TryParse(valLow, out valIntLow);
                                if (!resultParse)
                                {
                                    throw new BTException(string.Format(Localize.GetString("err.DefValNotValid"), valLow, dv.Low_Key));
                                }                                
                            }
                            else if (gce.Key == dv.High_Key)
                            {
                                foundHigh = true;

                                string valHigh = gce.GetDisplayedText();
                                bool resultParse = int.TryParse(valHigh, out valIntHigh);
                                if (!resultParse)
                                {
                                    throw new BTException(string.Format(Localize.GetString("err.DefValNotValid"), valHigh, dv.High_Key));
                                }                                
                            }

                            // Stops scanning the cells once both bound cells are found.
                            if (foundLow && foundHigh)
                            {
                                break;
                            }
                        }

                        if (!foundLow)
                        {
                            throw new BTException(string.Format(Localize.GetString("err.DefValNotFoundCol"), dv.Low_Key));
                        }
                        if (!foundHigh)
                        {
                            throw new BTException(string.Format(Localize.GetString("err.DefValNotFoundCol"), dv.High_Key));
                        }

                        // Reversed bounds show a message only when showMsg is true, and the loop
                        // below then adds nothing for this entity. Example: low 3 and high 5 add
                        // 3, 4 and 5.
                        if (valIntLow > valIntHigh)
                        {
                        	if (showMsg)
                        	{
                        		MessageBox.Show(string.Format(Localize.GetString("err.DefValMinMaxColCompare"), valIntLow, valIntHigh));
                        	}
                        }

                        //Add every elem in the range
                        for (int k = valIntLow; k <= valIntHigh; k++)
                        {
                            if (!listVal.Contains(k))
                            {
                                listVal.Add(k);
                            }
                        }
                    }
                }
            }

            //Sort the list of values that have to be excluded from default value. In this way it will be easier to find the gaps
            //between the elements with a linear scan of the list.
            listVal.Sort();

            // Range mode: with In, returns the lowest unused integer in [minVal, maxVal]; without
            // In, the highest unused integer below minVal.
            if (DefValMode == E_DefValModality.Range)
            {
                if (DefValRange.In)
                {
                    // Example: minVal 1, maxVal 5 and listVal {1, 2, 4} return "3".
                    for (int k = minVal; k <= maxVal; k++)
                    {
                        if (!listVal.Contains(k)) 
                        {
                            return k.ToString();
                        }
                    }

                    //If we have reached this point it means that all the range between minVal and maxval is occupied
                    if (DefValRange.Msg != string.Empty)
                    {
                    	if (showMsg)
                    	{
                    		MessageBox.Show(Localize.GetString(DefValRange.Msg));
                    	}
                    }                    
                    // Reached when every integer in the range is taken or minVal exceeds maxVal so
                    // the loop never ran; the result falls back to maxVal, after the optional
                    // localized message.
                    return maxVal.ToString();
                }
                else
                {
                    // Counts down from minVal - 1 with no lower limit; listVal is finite, so a
                    // free value is found. Example: minVal 10 and listVal {8, 9} return "7".
                    int valOut = minVal - 1;
                    for (int k = valOut; ; k--)
                    {
                        if (!listVal.Contains(k))
                        {
                            return k.ToString();
                        }
                    }
                }
            }
            else if (DefValMode == E_DefValModality.Min)
            {
                // Min mode starts from minVal, or minVal - 1 when outside the range, but a
                // non-empty listVal replaces that with one below its smallest value, which is
                // listVal[0] since the list is sorted.
                int minDefValOut = minVal;
                if (!DefValRange.In)
                {
                    minDefValOut = minDefValOut - 1;
                }

                if (listVal.Count > 0)
                {
                    minDefValOut = listVal[0] - 1;
                }

                // The candidate is returned only if it lies in [minVal, maxVal], otherwise minVal.
                // Example: range 1..10 with listVal {5, 7} gives "4"; with listVal {1} the
                // candidate 0 is outside, so "1" is returned.
                if (DefValRange.In)
                {
                    if (minDefValOut >= minVal && minDefValOut <= maxVal)
                    {
                        return minDefValOut.ToString();
                    }
                    else
                    {
                        if (DefValRange.Msg != string.Empty)
                        {
                        	if (showMsg)
                        	{
                        		MessageBox.Show(Localize.GetString(DefValRange.Msg));
                        	}
                        }
                        return minVal.ToString();
                    }
                }
                else
                {
                    // A candidate that falls inside the range is replaced by minVal - 1. Example:
                    // range 10..20 with listVal {15} gives candidate 14, so "9"; with listVal {5}
                    // it gives "4".
                    if (minDefValOut >= minVal && minDefValOut <= maxVal)
                    {
                        return (minVal - 1).ToString();
                    }
                    else
                    {
                        return minDefValOut.ToString(); 
                    }
                }
            }
            else if (DefValMode == E_DefValModality.Max)
            {
                // Max mode mirrors Min: start at maxVal, or maxVal + 1 when outside, and a
                // non-empty listVal replaces that with one above its largest value.
                int maxDefValOut = maxVal;
                if (!DefValRange.In)
                {
                    maxDefValOut = maxDefValOut + 1;
                }

                if (listVal.Count > 0)
                {
                    maxDefValOut = listVal[listVal.Count - 1] + 1;
                }

                // Example: range 1..10 with listVal {3} gives "4"; with listVal {10} the candidate
                // 11 is outside, so "10" is returned.
                if (DefValRange.In)
                {
                    if (maxDefValOut >= minVal && maxDefValOut <= maxVal)
                    {
                        return maxDefValOut.ToString();
                    }
					else
					{
                        if (DefValRange.Msg != string.Empty)
                        {
                        	if (showMsg)
                        	{
                        		MessageBox.Show(Localize.GetString(DefValRange.Msg));
                        	}
                        }
                        return maxVal.ToString();
					}
                }
                else
                {
                    // A candidate inside the range becomes maxVal + 1. Example: range 1..10 with
                    // listVal {3} returns "11".
                    if (maxDefValOut >= minVal && maxDefValOut <= maxVal)
                    {
                        return (maxVal + 1).ToString();
                    }
                    else
                    {
                        return maxDefValOut.ToString();
                    }
                }
            }

            // Reached only for a DefValMode other than Value, Range, Min and Max.
            return string.Empty;
        }

        /// <summary>
        /// Gives the configured value without evaluating the range or other entities: DefValFixed
        /// in Value mode, otherwise an empty string.
        /// </summary>
        internal string GetFixedDefaultValue()
        {
            if (DefValMode == E_DefValModality.Value)
            {
                return DefValFixed;
            }
            return "";
        }

        /// <summary>
        /// Builds the display label: null when Tag is null, otherwise Tag, localized if LocalizeTag
        /// is set, followed by the optional suffix.
        /// </summary>
        internal string GetDescription()
        {
            if (Tag == null)
            {
                return null;
            }
            
            string suffix = string.Empty;
            if (!string.IsNullOrEmpty(TagSuffix))
            {
                suffix = LocalizeTagSuffix ? Localize.GetString(TagSuffix) : TagSuffix;
                if (!string.IsNullOrEmpty(TagSuffixFormat))
                {
                    // TagSuffixFormat receives the suffix as {0}. Example: Tag "Temp", suffix "C"
                    // and format " [{0}]" without localization give "Temp [C]".
                    suffix = string.Format(TagSuffixFormat, suffix);
                }
            }

            if (!LocalizeTag)
            {
                return Tag + suffix;
            }
            
            return Localize.GetString(Tag) + suffix;
        }

        internal string GetComment()
        {
            // Null or empty is returned unchanged, so it is never passed to Localize.GetString.
            if (String.IsNullOrEmpty(TagComm))
            {
                return TagComm;
            }
            
            if (!LocalizeTagComm)
            {
                return TagComm;
            }
            
            return Localize.GetString(TagComm);
        }
        
        /// <summary>
        /// No-op in the base class; virtual so a subclass can override it.
        /// </summary>
        internal virtual void Translate()
        {
        }

        /// <summary>
        /// Counts the handlers currently subscribed to GetProjectLeafVal, 0 when none.
        /// </summary>
        internal static int GetNumHandlerGetPrjLeafEv()
        {
            if (GetProjectLeafValCallback == null)
            {
                return 0;
            }
            else
            {
                return GetProjectLeafValCallback.GetInvocationList().Length;
            }
        }
	}

    /// <summary>
    /// Range bounds and options used by Content.GetDefaultValue outside Value mode.
    /// </summary>
    internal class ContentDefValRange
    {
        /// <summary>
        /// True searches inside [min, max]; false searches outside it, below min or above max
        /// depending on the mode.
        /// </summary>
        internal bool In
        {
            get;
            set;
        }

        /// <summary>
        /// Localization key shown in a message box when no in-range value is available and showMsg
        /// is true; an empty string suppresses it.
        /// </summary>
        internal string Msg
        {
            get;
            set;
        }

        internal E_DefValRangeType MinType
        {
            get;
            set;
        }

        /// <summary>
        /// Literal integer text for a Fix bound, or a key handed to the GetProjectLeafVal handlers
        /// for a Tag bound.
        /// </summary>
        internal string MinVal
        {
            get;
            set;
        }

        internal E_DefValRangeType MaxType
        {
            get;
            set;
        }

        internal string MaxVal
        {
            get;
            set;
        }

        /// <summary>
        /// Copies every field into an existing object supplied by the caller rather than returning
        /// a new one.
        /// </summary>
        internal void Clone(ContentDefValRange targetContent)
        {
            targetContent.In = this.In;
            targetContent.Msg = this.Msg;
            targetContent.MinType = this.MinType;
            targetContent.MinVal = this.MinVal;
            targetContent.MaxType = this.MaxType;
            targetContent.MaxVal = this.MaxVal;
        }
    }

    /// <summary>
    /// Names the grid cell or cells whose integer values count as taken: Single mode uses Key,
    /// Range mode uses Low_Key and High_Key.
    /// </summary>
    internal class ContentDefValCol
    {
        internal E_DefValColMode Mode
        {
            get;
            set;
        }

        internal string Key
        {
            get;
            set;
        }

        internal string Low_Key
        {
            get;
            set;
        }

        internal string High_Key
        {
            get;
            set;
        }

        internal ContentDefValCol()
        {
        }

        /// <summary>
        /// Copies all four fields into the supplied target.
        /// </summary>
        internal void Clone(ContentDefValCol targetContent)
        {
            targetContent.High_Key = this.High_Key;
            targetContent.Low_Key = this.Low_Key;
            targetContent.Key = this.Key;
            targetContent.Mode = this.Mode;
        }
    }
}
