// Stand-in for VisualHint SmartPropertyGrid (not served by a registry): the value of a property,
// read and written on a property of the target object through its type converter.
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace VisualHint.SmartPropertyGrid
{
    public class PropertyValue
    {
        private readonly PropertyDescriptor _descriptor;
        private PropertyValidatorBase _validator;

        internal PropertyValue(object target, string propertyName)
        {
            TargetInstance = target;
            _descriptor = TypeDescriptor.GetProperties(target)[propertyName];
            if (_descriptor == null)
                throw new ArgumentException("No property " + propertyName + " on " + target.GetType().Name);
        }

        internal Property Owner { get; set; }

        public object TargetInstance { get; private set; }

        public bool ReadOnly { get; set; }

        public ImageList ImageList { get; set; }

        public Size ImageSize { get; set; }

        /// <summary>Checks a value before it is set; it knows the property it checks.</summary>
        public PropertyValidatorBase Validator
        {
            get { return _validator; }
            set
            {
                _validator = value;
                if (value != null)
                    value.Enumerator = Owner.Enumerator;
            }
        }

        private ITypeDescriptorContext Context
        {
            get { return new PropertyTypeDescriptorContext(Owner, TargetInstance, _descriptor, null); }
        }

        /// <summary>The value's text, as the property's type converter gives it.</summary>
        public string DisplayString
        {
            get
            {
                object value = _descriptor.GetValue(TargetInstance);
                object text = _descriptor.Converter.ConvertTo(Context, null, value, typeof(string));
                return text == null ? string.Empty : text.ToString();
            }
        }

        /// <summary>Sets the value as it is (no conversion, no check).</summary>
        public void SetValue(object value)
        {
            _descriptor.SetValue(TargetInstance, value);
        }

        /// <summary>
        /// Sets the value from the text that the user typed: converted by the type converter and
        /// checked by the validator. False (and nothing set) if the check refuses it.
        /// </summary>
        internal bool SetValueFromText(string text)
        {
            if (ReadOnly)
                return false;
            object value = _descriptor.Converter.CanConvertFrom(Context, typeof(string))
                ? _descriptor.Converter.ConvertFrom(Context, null, text) : text;
            if (_validator != null && !_validator.Check(value, false))
                return false;
            SetValue(value);
            return true;
        }
    }

    public class PropertyTypeDescriptorContext : ITypeDescriptorContext
    {
        public PropertyTypeDescriptorContext(Property property, object instance, PropertyDescriptor descriptor, PropertyGrid grid)
        {
            Property = property;
            Instance = instance;
            PropertyDescriptor = descriptor;
            Grid = grid;
        }

        public Property Property { get; private set; }

        public PropertyGrid Grid { get; private set; }

        public IContainer Container { get { return null; } }

        public object Instance { get; private set; }

        public PropertyDescriptor PropertyDescriptor { get; private set; }

        public object GetService(Type serviceType) { return null; }

        public void OnComponentChanged() { }

        public bool OnComponentChanging() { return true; }
    }

    /// <summary>Checks a value before the grid sets it; Message tells why it refused.</summary>
    public abstract class PropertyValidatorBase
    {
        public string Message { get; set; }

        /// <summary>The property whose values it checks.</summary>
        public PropertyEnumerator Enumerator { get; set; }

        /// <summary>True if the value is accepted; with modify the validator may correct the value.</summary>
        public abstract bool Check(object value, bool modify);
    }

    /// <summary>Accepts values between Min and Max.</summary>
    public class PropertyValidatorMinMax : PropertyValidatorBase
    {
        public PropertyValidatorMinMax(IComparable min, IComparable max)
        {
            Min = min;
            Max = max;
        }

        public IComparable Min { get; set; }

        public IComparable Max { get; set; }

        public override bool Check(object value, bool modify)
        {
            IComparable v = (IComparable)Convert.ChangeType(value, Min.GetType());
            bool ok = v.CompareTo(Min) >= 0 && v.CompareTo(Max) <= 0;
            Message = ok ? "" : value + " is not contained between " + Min + " and " + Max + ".";
            return ok;
        }
    }
}
