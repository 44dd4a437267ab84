/*
 * Validates model entity values against their content type, an optional regular expression and the
 * project's localization character set. It reports the first failure as a ValidityItem carrying a
 * severity, a message and the entity's absolute path, or null when the value passes. DoFormalCheck
 * runs type, regex and localization checks in that order and stops at the first that fails; type
 * and regex failures are errors, while a localization failure is only a warning. CheckType
 * dispatches on the content type to private helpers, each of which rejects null. When asked, the
 * checks also set the entity's ParameterStatus, and DoFormalChecks applies them to every entity of
 * a model.
 */
using System.Collections.Generic;
using CalraVia.GalviVex.Localization;
using CalraVia.Core.Utils;
using CalraVia.Core.Validation;
using CalraVia.Core.Validation.ProjectsValidity;

namespace CalraVia.GalviVex.Model
{
    internal class ValidatorManager
    {
        /// <summary>
        /// Resource key for the regex failure message, used when the content gives no RegExpMsg of
        /// its own.
        /// </summary>
        private const string _defaultRegExpErrMsg = "regExp.defaultErr";

        /// <summary>
        /// Runs only the regex check. With setEntityStatus false, ParameterStatus is left
        /// untouched, so a value can be tested without changing the entity. On success item is null
        /// and the result is true.
        /// </summary>
        public static bool DoRegExpCheckOnly(ModelEntity ntt, object value, out ValidityItem item, bool setEntityStatus)
        {
            item = new ValidityItem();
            item.Severity = Severity.Error;

            string errMsg;
            GridCellEntity gce = ntt as GridCellEntity;

            if (!CheckRegExp(ntt, value, out errMsg))
            {
                if (setEntityStatus)
                    ntt.ParameterStatus = EntityStatus.Error;
                item.ItemValidityDescription = errMsg;

                // Grid cells take their path from GridCellEntity's own GetAbsolutePath; other
                // entities use ModelEntity's.
                if (gce != null)
                    item.AbsolutePath = gce.GetAbsolutePath();
                else
                    item.AbsolutePath = ntt.GetAbsolutePath();

                return false;
            }
            if (setEntityStatus)
                ntt.ParameterStatus = EntityStatus.Ok;
            // A null item means no problem. DoFormalChecks stores it into FormalValidity, which
            // clears an earlier failure.
            item = null;
            return true;
        }


        /// <summary>
        /// Validates the entity's current Value and always writes ParameterStatus through the
        /// overload at 559.
        /// </summary>
        static bool DoFormalCheck(ModelEntity ntt, List<string> localizationStrings, out ValidityItem item)
        {
            return DoFormalCheck(ntt, ntt.Value, localizationStrings, out item);
        }

        internal static bool DoFormalCheck(ModelEntity ntt, object value, List<string> localizationStrings, out ValidityItem item, bool setEntityStatus)
        {
            item = new ValidityItem();
            item.Severity = Severity.Error;

            string errMsg;
            GridCellEntity gce = null;
            if (ntt is GridCellEntity)
            {
                gce = ntt as GridCellEntity;
            }

            // A type failure returns at once, so regex and localization are not checked and only
            // one message is reported.
            if (!CheckType(ntt, value, out errMsg))
            {
                if (setEntityStatus)
                    ntt.ParameterStatus = EntityStatus.Error;
                item.ItemValidityDescription = errMsg;

                if (gce != null)
                    item.AbsolutePath = gce.GetAbsolutePath();
                else
                    item.AbsolutePath = ntt.GetAbsolutePath();

                return false;
            }

            if (!CheckRegExp(ntt, value, out errMsg))
            {
                if (setEntityStatus)
                    ntt.ParameterStatus = EntityStatus.Error;
                item.ItemValidityDescription = errMsg;

                if (gce != null)
                    item.AbsolutePath = gce.GetAbsolutePath();
                else
                    item.AbsolutePath = ntt.GetAbsolutePath();

                return false;
            }

            // This check runs only after CheckType passed. Every CheckType branch rejects null, so
            // value is non-null here.
            if (!CheckLocalizationStrings(ntt, value, localizationStrings, out errMsg))
            {
                // if it is localization and the string is not valid, we don't give an error, just a warning
                item.Severity = Severity.Warning;
                if (setEntityStatus)
                    ntt.ParameterStatus = EntityStatus.Warning;
                item.ItemValidityDescription = errMsg;

                if (gce != null)
                    item.AbsolutePath = gce.GetAbsolutePath();
                else
                    item.AbsolutePath = ntt.GetAbsolutePath();

                return false;
            }
            if (setEntityStatus)
                ntt.ParameterStatus = EntityStatus.Ok;
            item = null;
            return true;
        }

        /// <summary>
        /// Same as the full overload with setEntityStatus true.
        /// </summary>
        internal static bool DoFormalCheck(ModelEntity ntt, object value, List<string> localizationStrings, out ValidityItem item)
        {
            return DoFormalCheck(ntt, value, localizationStrings, out item, true);
        }

        internal static void DoFormalChecks(Entities model)
        {
            ValidityItem item;

            // Each entity is rechecked with the model's localization strings, and its
            // FormalValidity becomes the resulting item or null.
            foreach (ModelEntity ntt in model.GetAllModelEntities())
            {
                DoFormalCheck(ntt, model.LocalizationStrings, out item);
                ntt.FormalValidity = item;
            }
        }

        internal static bool CheckType(ModelEntity ntt, object value, out string errMsg)
        {
            // This default message survives only for types without a case, which fall to default
            // and return false.
            errMsg = Localize.GetString("GalviVex.Validation.ParameterTypeNotManaged");

            switch (ntt.Content.Type)
            {
                // A Counter is validated as a String, so any non-null value passes.
                case ModelEntityType.Counter:
                    return CheckString(ntt, value, out errMsg);
                case ModelEntityType.Date:
                    return CheckDate(ntt, value, out errMsg);
                case ModelEntityType.DateTime:
                    return CheckDateTime(ntt, value, out errMsg);
                case ModelEntityType.Float:
                    return CheckFloat(ntt, value, out errMsg);
                case ModelEntityType.Int:
                    return CheckInt(ntt, value, out errMsg);
                // A List whose content has a Range must also hold an in-range value. An
                // out-of-range value is corrected rather than reported: the entity goes back to
                // PreviousValue if that is in range, otherwise it is set to Range.Min. Either way
                // the result is true. With range 1..10, value "15" and PreviousValue "4", the
                // entity is set back to "4"; with PreviousValue "20", Value becomes the text of
                // Min.
                case ModelEntityType.List:
                    var contentL = ntt.Content as RangeContent;
                    bool listOk = CheckList(ntt, value, out errMsg);
                    if (listOk && contentL != null && contentL.Range != null)
                    {
                        // Whether ModifiedMem held a value is captured before the correction,
                        // because the branches below may set it.
                        bool modif = ntt.ModifiedMem.HasValue;
                        if (!CheckNumericRange(ntt, value, out errMsg))
                        {
                            if (CheckNumericRange(ntt, ntt.PreviousValue, out errMsg))
                            {
                                ntt.SilentSetValue(ntt.PreviousValue); // restore old value
                                if (!ntt.ModifiedMem.HasValue)
                                    ntt.ModifiedMem = ntt.Modified;
                            }
                            else
                            {
                                ntt.Value = contentL.Range.Min.ToString();
                                if (!ntt.ModifiedMem.HasValue)
                                    ntt.ModifiedMem = true;
                            }
                            // If ModifiedMem already held a value on entry, Modified is restored
                            // from it and it is cleared. Otherwise the value recorded just above
                            // stays in ModifiedMem.
                            if (modif)
                            {
                                ntt.Modified = ntt.ModifiedMem.Value;
                                ntt.ModifiedMem = null;
                            }
                            return true;
                        }
                        return true;
                    }
                    return listOk;
                case ModelEntityType.NumericList:
                    return CheckNumericList(ntt, value, out errMsg);
                case ModelEntityType.NumericRange:
                    return CheckNumericRange(ntt, value, out errMsg);
                case ModelEntityType.Plugin:
                    return CheckPlugin(ntt, value, out errMsg);
                case ModelEntityType.PwdOpen:
                    return CheckPwdOpen(ntt, value, out errMsg);
                case ModelEntityType.String:
                    return CheckString(ntt, value, out errMsg);
                case ModelEntityType.ResString:
                    return CheckResString(ntt, value, out errMsg);
                case ModelEntityType.TagList:
                    return CheckTagList(ntt, value, out errMsg);
                case ModelEntityType.Time:
                    return CheckTime(ntt, value, out errMsg);
                case ModelEntityType.TrackBar:
                    return CheckTrackBarValue(ntt, value, out errMsg);
                case ModelEntityType.HVACAddress:
                    return CheckHvacAddress(ntt, value, out errMsg);

                // Types with no case fail with the "type not managed" message.
                default:
                    return false;
            }
        }

        /// <summary>
        /// Passes when the entity need not be localized or the character list is null or empty.
        /// Otherwise it checks value.ToString() with BTUtil.DoRegExpValidation and puts the
        /// returned invalid part into the message.
        /// </summary>
        private static bool CheckLocalizationStrings(ModelEntity ntt, object value, List<string> localizationStrings, out string errMsg)
        {
            errMsg = string.Empty;

            if (!ntt.HasToBeLocalizad())
                return true;

            if (localizationStrings == null)
                return true;

            if (localizationStrings.Count == 0)
                return true;

            string invalid;
            if (BTUtil.DoRegExpValidation(value.ToString(), localizationStrings, out invalid))
                return true;

            else
            {
                errMsg = string.Format(Localize.GetString("GalviVex.Validation.CharsNotSupported"), invalid);
                return false;
            }
        }

        /// <summary>
        /// With no RegExp every value passes, null included. With a RegExp, null fails with an
        /// empty message. A failed match formats RegExpMsg, or the default key when RegExpMsg is
        /// empty, with the entity's description.
        /// </summary>
        internal static bool CheckRegExp(ModelEntity par, object value, out string errMsg)
        {
            errMsg = string.Empty;

            if (string.IsNullOrEmpty(par.Content.RegExp))
                return true;

            if (value == null)
                return false;

            // a regular expression has been specified, use it for validation
            var ok = Validator.CheckRegex(((value.ToString())), par.Content.RegExp);
            if (ok)
                return true;

            errMsg = !string.IsNullOrEmpty(par.Content.RegExpMsg) ?
                                 string.Format(Localize.GetString(par.Content.RegExpMsg), par.GetDescription())
                                 :
                                 string.Format(Localize.GetString(_defaultRegExpErrMsg), par.GetDescription());

            return false;
        }

        /// <summary>
        /// Check the date parameter.
        /// </summary>
        private static bool CheckDate(ModelEntity par, object value, out string errMsg)
        {
            // This pattern repeats in the typed checks: errMsg starts as the null-value message,
            // is replaced by a type-specific message after the null test, and is cleared on
            // success.
            errMsg = Localize.GetString("GalviVex.Validation.NullValue");

            if (value == null)
                return false;

            var dateString = value.ToString();
            errMsg = string.Format(Localize.GetString("GalviVex.Validation.Date"), dateString, par.GetDescription());
            System.DateTime date;
            // DateTime.TryParse without a culture uses the current culture, so the accepted date
            // formats depend on the machine's settings.
            var ok = System.DateTime.TryParse(dateString, out date);

            if (ok)
                errMsg = string.Empty;

            return ok;
        }

        private static bool CheckDateTime(ModelEntity par, object value, out string errMsg)
        {
            errMsg = Localize.GetString("GalviVex.Validation.NullValue");

            if (value == null)
                return false;

            var dateString = value.ToString();
            errMsg = Localize.GetString("GalviVex.Validation.DateTime", dateString, par.GetDescription());
            System.DateTime date;
            var ok = System.DateTime.TryParse(dateString, out date);

            if (ok)
                errMsg = string.Empty;

            return ok;
        }

        private static bool CheckTime(ModelEntity par, object value, out string errMsg)
        {
            errMsg = Localize.GetString("GalviVex.Validation.NullValue");

            if (value == null)
                return false;

            var timeString = value.ToString();
            errMsg = Localize.GetString("GalviVex.Validation.Time", timeString, par.GetDescription());
            var ok = Validator.CheckTime(timeString);

            if (ok)
                errMsg = string.Empty;

            return ok;
        }

        private static bool CheckFloat(ModelEntity par, object value, out string errMsg)
        {
            errMsg = Localize.GetString("GalviVex.Validation.NullValue");

            if (value == null)
                return false;

            //check the value data type
            var tString = value.ToString();
            errMsg = string.Format(Localize.GetString("GalviVex.Validation.Float"), tString, par.GetDescription());
            float t;
            // float.TryParse uses the current culture, so whether "1.5" or "1,5" parses depends on
            // the decimal separator in force.
            var ok = float.TryParse(tString, out t);

            if (ok)
                errMsg = string.Empty;

            return ok;
        }

        private static bool CheckInt(ModelEntity par, object value, out string errMsg)
        {
            errMsg = Localize.GetString("GalviVex.Validation.NullValue");

            if (value == null)
                return false;

            var val = value.ToString();
            errMsg = string.Format(Localize.GetString("GalviVex.Validation.Integer"), val, par.GetDescription());

            var ok = Validator.CheckIfNumeric(val);

            if (ok)
                errMsg = string.Empty;

            return ok;
        }

        /// <summary>
        /// List, NumericList, Plugin, String, ResString, TagList and TrackBar values are checked
        /// only for null, and errMsg stays empty even when they fail.
        /// </summary>
        private static bool CheckList(ModelEntity par, object value, out string errMsg)
        {
            errMsg = string.Empty;

            if (value == null)
                return false;

            return true;
        }

        private static bool CheckNumericList(ModelEntity par, object value, out string errMsg)
        {
            errMsg = string.Empty;

            if (value == null)
                return false;

            return true;
        }

        /// <summary>
        /// Fails with the null-value message when the content is not a RangeContent or the value is
        /// null. Range itself must be set here; the List branch of CheckType checks that before
        /// calling. The failure message shows the value, the description, min and max, and
        /// AllowFloat decides whether non-integer values may pass.
        /// </summary>
        private static bool CheckNumericRange(ModelEntity par, object value, out string errMsg)
        {
            errMsg = Localize.GetString("GalviVex.Validation.NullValue");

            var nRange = par.Content as RangeContent;

            if (nRange == null)
                return false;

            if (value == null)
                return false;

            var item = nRange.Range;
            var min = item.Min;
            var max = item.Max;

            //check the value data type
            var val = value.ToString();
            errMsg = string.Format(Localize.GetString("GalviVex.Validation.NumericRange"), val, par.GetDescription(), min.ToString(), max.ToString());

            var ok = Validator.CheckIfValueInInterval(val, min, max, nRange.AllowFloat);

            if (ok)
                errMsg = string.Empty;

            return ok;
        }

        private static bool CheckPlugin(ModelEntity par, object value, out string errMsg)
        {
            errMsg = string.Empty;

            if (value == null)
                return false;

            return true;
        }

        private static bool CheckPwdOpen(ModelEntity par, object value, out string errMsg)
        {
            // Unlike the other checks, the password message is set before the null test, so a null
            // value fails with it too.
            errMsg = Localize.GetString("GalviVex.Validation.PasswordOpen");

            if (value == null)
                return false;

            var ok = Validator.CheckOpenPassword(value.ToString());

            if (ok)
                errMsg = string.Empty;

            return ok;
        }

        private static bool CheckString(ModelEntity par, object value, out string errMsg)
        {
            errMsg = string.Empty;

            if (value == null)
                return false;

            return true;
        }

        private static bool CheckResString(ModelEntity par, object value, out string errMsg)
        {
            errMsg = string.Empty;

            if (value == null)
                return false;

            return true;
        }

        private static bool CheckTagList(ModelEntity par, object value, out string errMsg)
        {
            errMsg = string.Empty;

            if (value == null)
                return false;

            return true;
        }

        private static bool CheckTrackBarValue(ModelEntity ntt, object value, out string errMsg)
        {
            errMsg = string.Empty;

            if (value == null)
                return false;

            return true;
        }

        /// <summary>
        /// The messages here are fixed English text rather than localized keys. Only whether
        /// SplitHvacAddress succeeds decides the result; the zone and device it returns are not
        /// used.
        /// </summary>
        private static bool CheckHvacAddress(ModelEntity ntt, object value, out string errMsg)
        {
            errMsg = string.Empty;

            if (value == null)
            {
                errMsg = "Value of HVAC address cannot be null";
                return false;
            }
            string zone;
            string device;
            bool isOk = HvacContent.SplitHvacAddress(value.ToString(), out zone, out device);
            if (!isOk)
                errMsg = string.Format("Value not valid for HVAC address ({0})", value);
            return isOk;
        }
    }
}
