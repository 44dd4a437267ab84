/*
 * Lets a byte array be edited as text in a property grid's drop-down. EditValue turns the current
 * array into hex text with ToHex, shows it in a text box and parses the text back with FromHex
 * once the drop-down closes. The two conversions are public and static, so other code can reuse
 * them.
 */
using System;
using System.ComponentModel;
using System.Drawing.Design;
using System.Globalization;
using System.Text;
using System.Windows.Forms;
using System.Windows.Forms.Design;

namespace Nit.Pelsario.ByteArrayEditor
{
    /// <summary>
    /// Property-grid editor of a byte array message field: the bytes are edited as hex pairs in a drop-down text box.
    /// </summary>
    public class ByteArrayEditor : UITypeEditor
    {
        public override UITypeEditorEditStyle GetEditStyle(ITypeDescriptorContext context)
        {
            return UITypeEditorEditStyle.DropDown;
        }

        public override object EditValue(ITypeDescriptorContext context, IServiceProvider provider, object value)
        {
            // Without the editor service no drop-down can be shown, so the value is returned
            // unchanged.
            IWindowsFormsEditorService service = provider == null ? null : (IWindowsFormsEditorService)provider.GetService(typeof(IWindowsFormsEditorService));
            if (service == null)
                return value;
            TextBox box = new TextBox();
            box.Text = ToHex(value as byte[]);
            // DropDownControl returns only after the drop-down closes, so box.Text then holds the
            // user's edit.
            service.DropDownControl(box);
            return FromHex(box.Text);
        }

        public static string ToHex(byte[] bytes)
        {
            if (bytes == null)
                return "";
            StringBuilder text = new StringBuilder();
            foreach (byte b in bytes)
                text.Append(b.ToString("X2")).Append(' ');
            // For example, {0x0A, 0xFF} gives "0A FF"; TrimEnd removes the space after the last
            // pair.
            return text.ToString().TrimEnd();
        }

        public static byte[] FromHex(string text)
        {
            // Spaces and dashes both separate bytes, so "0A FF" and "0A-FF" give the same array;
            // repeated separators add no empty entries.
            string[] pairs = text.Split(new char[] { ' ', '-' }, StringSplitOptions.RemoveEmptyEntries);
            if (pairs.Length == 0)
                return null;
            byte[] bytes = new byte[pairs.Length];
            for (int i = 0; i < pairs.Length; i++)
                bytes[i] = byte.Parse(pairs[i], NumberStyles.HexNumber, CultureInfo.InvariantCulture);
            return bytes;
        }
    }
}
