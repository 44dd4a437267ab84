/*
 * Converts a byte to exactly two uppercase hex digits and reads typed hex text back as a byte,
 * leaving every other type to the base TypeConverter.
 */
using System;
using System.ComponentModel;
using System.Globalization;

namespace Nit.Pelsario.ByteArrayEditor
{
    /// <summary>
    /// Shows a byte of a message field as two hex digits in a property grid and reads it back.
    /// </summary>
    public class ByteConverter : TypeConverter
    {
        public override bool CanConvertFrom(ITypeDescriptorContext context, Type sourceType)
        {
            // Only strings are added to the source types the base converter already accepts.
            return sourceType == typeof(string) || base.CanConvertFrom(context, sourceType);
        }

        public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, object value)
        {
            string text = value as string;
            if (text == null)
                return base.ConvertFrom(context, culture, value);
            text = text.Trim();
            if (text.StartsWith("0x", StringComparison.OrdinalIgnoreCase))
                text = text.Substring(2);
            // Empty or non-hex text throws FormatException, and a value above FF throws
            // OverflowException.
            return byte.Parse(text, NumberStyles.HexNumber, CultureInfo.InvariantCulture);
        }

        public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destinationType)
        {
            if (destinationType == typeof(string) && value is byte)
                return ((byte)value).ToString("X2");
            return base.ConvertTo(context, culture, value, destinationType);
        }
    }
}
