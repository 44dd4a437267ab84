using System;
using System.Globalization;

namespace CalraVia.Core.Validation
{
    public static partial class Validator
    {
        /// <summary>True for a time of day written H:mm or H:mm:ss.</summary>
        public static bool CheckTime(string value)
        {
            DateTime time;
            return value != null && DateTime.TryParseExact(value, new[] { "H:mm", "H:mm:ss", "HH:mm", "HH:mm:ss" },
                CultureInfo.InvariantCulture, DateTimeStyles.None, out time);
        }

        /// <summary>True for a whole number.</summary>
        public static bool CheckIfNumeric(string value)
        {
            long number;
            return long.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, out number);
        }

        /// <summary>True if the value is a number (whole unless allowFloat) between min and max, both included.</summary>
        public static bool CheckIfValueInInterval(string value, object min, object max, bool allowFloat)
        {
            double number;
            long whole;
            if (allowFloat)
            {
                if (!double.TryParse(value, NumberStyles.Float, CultureInfo.InvariantCulture, out number))
                    return false;
            }
            else if (long.TryParse(value, NumberStyles.Integer, CultureInfo.InvariantCulture, out whole))
                number = whole;
            else
                return false;
            return number >= Convert.ToDouble(min, CultureInfo.InvariantCulture) && number <= Convert.ToDouble(max, CultureInfo.InvariantCulture);
        }
    }
}
