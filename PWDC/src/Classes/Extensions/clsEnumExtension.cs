/*
 * Extension that returns the DescriptionAttribute text of an enum value, or its ToString name when
 * the member has none.
 */
using System;
using System.ComponentModel;
using System.Reflection;

namespace PWDC.Classes.Extensions
{
    public static class clsEnumExtension
    {
        public static string GetDescription(this Enum value)
        {
            string retval = "";

            // Only a single defined member has a matching field. For an undefined or combined
            // value GetField returns null, and GetCustomAttribute then throws
            // ArgumentNullException.
            FieldInfo fieldInfo = value.GetType().GetField(value.ToString());

            DescriptionAttribute descriptionAttribute = Attribute.GetCustomAttribute(fieldInfo, typeof(DescriptionAttribute)) as DescriptionAttribute;

            if (descriptionAttribute == null)
            {
                retval = value.ToString();
            }
            else
            {
                retval = descriptionAttribute.Description;
            }

            return retval;
        }
    }
}
