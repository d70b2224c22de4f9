using System.Windows.Markup;

namespace PWDC.Classes.ValueConverter
{
    /// <summary>
    /// One case of a SwitchConverter: when the value reads When, the result is Then.
    /// </summary>
    [ContentProperty("Then")]
    public class SwitchConverterCase
    {
        public object When { get; set; }

        public object Then { get; set; }
    }
}
