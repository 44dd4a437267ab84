/*
 * Maps a Severity value to a relative path of an icon image for XAML bindings. Error, Warning and
 * Fatal each get their own image, while null or any other severity yields null. Because it derives
 * from MarkupExtension and ProvideValue returns itself, XAML can use it inline as a converter.
 */
namespace CalraVia.BTValidityManagerWpf.Converter {
    using CalraVia.Core.Validation.ProjectsValidity;
    using System;
    using System.Globalization;
    using System.Windows.Data;
    using System.Windows.Markup;

    public class MsgTypeTypeConverter : MarkupExtension, IValueConverter {
        public object Convert(object value, Type targetType, object parameter, CultureInfo culture) {
            if (value == null) {
                return null;
            }
            // A non-null value that is not a Severity throws InvalidCastException here.
            Severity severity = (Severity) value;
            switch (severity) {
                case Severity.Error:
                    return "../Resources/error.png";

                case Severity.Warning:
                    return "../Resources/sign_warning.png";

                case Severity.Fatal:
                    return "../Resources/sign_stop.png";
            }
            return null;
        }

        public object ConvertBack(object value, Type targetType, object parameter, CultureInfo culture) {
            return value;
        }

        public override object ProvideValue(IServiceProvider serviceProvider) {
            return this;
        }
    }
}
