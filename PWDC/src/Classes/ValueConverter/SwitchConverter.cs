/*
 * Turns a bound value into the Then of the first case in Cases whose When has the same text,
 * compared by upper-casing both ToString results. A last case with an empty When is a fallback: it
 * is taken when no earlier case has matched. Cases is the XAML content property, so cases written
 * inside the converter element fill the list. A null value throws, no match gives null, and
 * ConvertBack always throws NotSupportedException.
 */
using System;
using System.Windows.Markup;
using System.Windows.Data;
using System.Collections.Generic;

namespace PWDC.Classes.ValueConverter
{
    [ContentProperty("Cases")]
    public class SwitchConverter : IValueConverter
    {
        public List<SwitchConverterCase> Cases { get; set; }

        /// <summary>
        /// Constructor
        /// </summary>
        public SwitchConverter() {
            this.Cases = new List<SwitchConverterCase>();
        }

        /// <summary>
        /// Convert
        /// </summary>        
        public object Convert(object value, Type targetType, object parameter, System.Globalization.CultureInfo culture) {
            object result = null;

            // A null value throws instead of yielding null, so a binding that can deliver null
            // needs a fallback before it reaches this converter.
            if (value == null)
                throw new ArgumentNullException("value");

            if (this.Cases != null && this.Cases.Count > 0) {
                for (int i = 0; i < this.Cases.Count; i++) {
                    SwitchConverterCase item = this.Cases[i];
                    // The fallback test runs only on the last index. With cases "A"→1, "B"→2,
                    // ""→0, the value "c" skips the first two and returns 0. An empty When in any
                    // other position only matches a value whose text is empty.
                    if (i == this.Cases.Count-1 && item.When.ToString() == "") {
                        result = item.Then;
                        break;
                    }
                    else if (value == item || value.ToString().ToUpper() == item.When.ToString().ToUpper()) {
                        result = item.Then;
                        break;
                    }
                }
            }

            // Stays null when Cases is null or empty, or when nothing matched and the last case
            // has a non-empty When.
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
