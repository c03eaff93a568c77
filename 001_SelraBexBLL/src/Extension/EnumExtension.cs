/*
 * Reads metadata attached to individual enum members through reflection. The generic GetAttribute
 * finds a member's field by its name and returns the first attribute of the requested type, and
 * GetDefaultValue and GetIntegerValue build on it. The two description methods read
 * DescriptionAttribute directly. Values with no matching field give default, null or an empty
 * string rather than an exception.
 */
using System;
using System.Linq;
using System.ComponentModel;
using System.Reflection;

namespace SelraBex.BLL.Extension
{
    public static class EnumExtension
    {
        public static string GetDefaultValue(this Enum enumerator)
        {
            var value = GetAttribute<DefaultValueAttribute>(enumerator);
            // A member without DefaultValueAttribute gives an empty string, never null.
            if (value == null)
                return string.Empty;

            return Convert.ToString(value.Value);
        }

        public static TAttribute GetAttribute<TAttribute>(this Enum enumerator)
        {
            try
            {
                // The field is looked up by ToString(), so a combined flags value or an undefined
                // number has no field. GetField then returns null, the chained call throws, and
                // the catch returns default.
                return enumerator.GetType()
                    .GetField(enumerator.ToString())
                    .GetCustomAttributes(false)
                    .Where(a => a is TAttribute)
                    .Cast<TAttribute>()
                    .FirstOrDefault();
            }
            catch {}
            return default(TAttribute);
        }

        public static TAttribute GetAttribute<TAttribute>(this Enum enumerator, bool inherit)
        {
            try
            {
                return enumerator.GetType()
                    .GetField(enumerator.ToString())
                    .GetCustomAttributes(inherit)
                    .Where(a => a is TAttribute)
                    .Cast<TAttribute>()
                    .FirstOrDefault();
            }
            catch {}
            return default(TAttribute);
        }

        public static string GetDescription(this Enum value)
        {
            var type = value.GetType();
            // Enum.GetName gives null for a value with no named member, and that ends in the null
            // result.
            var name = Enum.GetName(type, value);
            if (name != null)
            {
                var field = type.GetField(name);
                if (field != null)
                {
                    var attr =
                       Attribute.GetCustomAttribute(field,
                         typeof(DescriptionAttribute)) as DescriptionAttribute;
                    if (attr != null)
                    {
                        return attr.Description;
                    }
                }
            }
            return null;
        }

        public static string GetDescriptionWithValue(this Enum value)
        {
            var type = value.GetType();
            var name = Enum.GetName(type, value);
            if (name != null)
            {
                var field = type.GetField(name);
                if (field != null)
                {
                    var attr =
                       Attribute.GetCustomAttribute(field,
                         typeof(DescriptionAttribute)) as DescriptionAttribute;
                    if (attr != null)
                    {
                        // Appends the numeric value, so a member described as "Débito" with value
                        // 2 gives "Débito (2)".
                        return attr.Description + @" (" + Convert.ToInt32(value) + @")";
                    }
                }
            }
            return null;
        }

        public static int GetIntegerValue(this Enum enumerator)
        {
            // Converts the DefaultValueAttribute text, not the member's own number, so
            // [DefaultValue("7")] yields 7. A member without the attribute passes an empty string,
            // which Convert.ToInt32 rejects with a FormatException.
            return Convert.ToInt32(enumerator.GetDefaultValue());
        }
    }
}
