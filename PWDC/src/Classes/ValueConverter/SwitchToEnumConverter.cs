/*
 * Works like SwitchConverter, but parses the matching case's Then into a member of the enum T,
 * ignoring case. It has no empty-When fallback, so a value with no matching case gives null. T is
 * fixed by a derived class, and every construction checks that T is an enum.
 */
using System;
using System.Windows.Markup;
using System.Windows.Data;
using System.Collections.Generic;

namespace PWDC.Classes.ValueConverter
{
    [ContentProperty("Cases")]
    public abstract class SwitchToEnumConverter<T> : IValueConverter where T : struct, IConvertible
    {
        public List<SwitchConverterCase> Cases { get; set; }

        /// <summary>
        /// Constructor
        /// </summary>
        public SwitchToEnumConverter() {
            // The struct and IConvertible constraints still admit non-enum types such as int, so
            // the check runs at run time in every derived constructor.
            if (!typeof(T).IsEnum)
                throw new ArgumentException("T must be an enumerated type");

            this.Cases = new List<SwitchConverterCase>();
        }

        /// <summary>
        /// Convert
        /// </summary>        
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture) {
            object result = null;

            if (value == null)
                throw new ArgumentNullException("value");

            if (this.Cases != null && this.Cases.Count > 0) {
                for (int i = 0; i < this.Cases.Count; i++) {
                    SwitchConverterCase item = this.Cases[i];
                    if (value == item || value.ToString().ToUpper() == item.When.ToString().ToUpper()) {
                        // Then's text must name a member of T, in any casing, or be a numeric
                        // string. Otherwise Enum.Parse throws ArgumentException. For example,
                        // "running" parses to a member named Running.
                        result = (T)Enum.Parse(typeof(T), item.Then.ToString(), true);
                        break;
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// ConvertBack
        /// </summary>
        public object ConvertBack(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture) {
            throw new NotSupportedException();
        }
    }
}
