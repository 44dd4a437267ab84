// Stand-in for VisualHint SmartPropertyGrid (not served by a registry): a property of the grid
// (a category or a value of a target object), with only the members the project calls.
using System.Collections.Generic;
using System.Drawing;

namespace VisualHint.SmartPropertyGrid
{
    public class Property
    {
        internal Property(int id, string name, PropertyValue value)
        {
            Id = id;
            DisplayName = name;
            Value = value;
            Enabled = true;
            Visible = true;
            Children = new List<PropertyEnumerator>();
            if (value != null)
                value.Owner = this;
        }

        public int Id { get; private set; }

        public string DisplayName { get; set; }

        public string Comment { get; set; }

        public Font Font { get; set; }

        public object Tag { get; set; }

        public PropertyFeel Feel { get; set; }

        public PropertyLook Look { get; set; }

        /// <summary>The value, null for a category.</summary>
        public PropertyValue Value { get; private set; }

        public bool Enabled { get; set; }

        public bool Visible { get; set; }

        internal PropertyEnumerator Enumerator { get; set; }

        internal List<PropertyEnumerator> Children { get; private set; }
    }

    /// <summary>Points at one property of the grid.</summary>
    public class PropertyEnumerator
    {
        internal PropertyEnumerator(Property property, PropertyEnumerator parent)
        {
            Property = property;
            Parent = parent;
            property.Enumerator = this;
        }

        public Property Property { get; private set; }

        internal PropertyEnumerator Parent { get; private set; }
    }

    /// <summary>How a property is edited: a name that the grid registers ("list", "button", …).</summary>
    public class PropertyFeel
    {
        internal PropertyFeel(string name)
        {
            Name = name;
        }

        public string Name { get; private set; }
    }

    /// <summary>How a property's value is drawn.</summary>
    public class PropertyLook
    {
        /// <summary>The text that shows the value.</summary>
        internal virtual string Format(string displayString)
        {
            return displayString;
        }
    }

    /// <summary>Draws the value as a row of asterisks.</summary>
    public class PropertyPasswordLook : PropertyLook
    {
        internal override string Format(string displayString)
        {
            return new string('*', displayString == null ? 0 : displayString.Length);
        }
    }

    /// <summary>The look of a value edited through a mask (9 a digit) with a prompt character; the stand-in applies neither.</summary>
    public class PropertyMaskedEditLook : PropertyLook
    {
        public PropertyMaskedEditLook(string mask, char promptChar)
        {
        }
    }
}
