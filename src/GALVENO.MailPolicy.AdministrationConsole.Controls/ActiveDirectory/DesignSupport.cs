// Message texts and the flags editor that ADPicker's properties name.
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing.Design;
using System.Reflection;
using System.Windows.Forms;
using System.Windows.Forms.Design;

namespace GALVENO.MailPolicy.AdministrationConsole.Controls.ActiveDirectory
{
    public static class ResourcesController
    {
        /// <summary>
        /// Err_COMError is the only entry; its text carries two format placeholders, {0} before the
        /// colon and {1} for the reported error.
        /// </summary>
        private static readonly Dictionary<string, string> Messages = new Dictionary<string, string>
        {
            { "Err_COMError", "{0}: the COM component reported an error: {1}" }
        };

        /// <summary>
        /// Format text for the key; an unknown key comes back as the text itself.
        /// </summary>
        public static string GetMessageString(string key)
        {
            string text;
            // A key that is not in the table comes back unchanged, so formatting it returns the
            // key text itself. A null key makes TryGetValue throw ArgumentNullException.
            return Messages.TryGetValue(key, out text) ? text : key;
        }
    }

    /// <summary>
    /// Drop-down check list for [Flags] enum properties in the property grid.
    /// </summary>
    public class FlagsUIEditor : UITypeEditor
    {
        public override UITypeEditorEditStyle GetEditStyle(ITypeDescriptorContext context)
        {
            return UITypeEditorEditStyle.DropDown;
        }

        public override object EditValue(ITypeDescriptorContext context, IServiceProvider provider, object value)
        {
            // If there is no provider, no editor service or no value, the value is returned
            // unchanged and no drop-down opens.
            var service = provider == null ? null : (IWindowsFormsEditorService)provider.GetService(typeof(IWindowsFormsEditorService));
            if (service == null || value == null)
                return value;
            Type type = value.GetType();
            // The value is held as a long so that enum values of any underlying type and the
            // struct's int bits can share one mask.
            long current = ToBits(value);
            var list = new CheckedListBox { CheckOnClick = true, BorderStyle = BorderStyle.None };
            // For an enum, the public static fields are its constants; for the struct, they are
            // its named instances. The struct's private bits field is an instance field, so it is
            // never listed.
            foreach (FieldInfo field in type.GetFields(BindingFlags.Public | BindingFlags.Static))
            {
                object flag = field.GetValue(null);
                long bits = ToBits(flag);
                // Zero-valued members are skipped, because (current & 0) == 0 would always show
                // them as checked. A composite member such as adptObjectCustom (0x1A) is listed
                // too, and it is checked only when 0x2, 0x8 and 0x10 are all set.
                if (field.FieldType == type && bits != 0)
                    list.Items.Add(flag, (current & bits) == bits);
            }
            // This call blocks until the drop-down closes; the check states are read back
            // afterwards.
            service.DropDownControl(list);
            long result = 0;
            // The result is the union of the checked items. So while a composite item stays
            // checked, all its bits stay set even if one of its parts is unchecked.
            foreach (object flag in list.CheckedItems)
                result |= ToBits(flag);
            if (type.IsEnum)
                return Enum.ToObject(type, result);
            // Struct types are rebuilt through their int-to-struct explicit operator. The result
            // was built only from int bits, so casting it back to int loses nothing.
            return type.GetMethod("op_Explicit", new[] { typeof(int) }).Invoke(null, new object[] { (int)result });
        }

        // Enums and flag structs with explicit int conversions (adPickerDownlevelFilter) are both edited.
        private static long ToBits(object flag)
        {
            if (flag is Enum)
                return Convert.ToInt64(flag);
            // The struct-to-int operator is selected by its parameter type, which tells it apart
            // from the int-to-struct operator of the same name.
            return (int)flag.GetType().GetMethod("op_Explicit", new[] { flag.GetType() }).Invoke(null, new[] { flag });
        }
    }
}
