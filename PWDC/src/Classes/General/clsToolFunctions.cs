using System;

namespace PWDC.Classes.General
{
    /// <summary>
    /// Small string and conversion helpers.
    /// </summary>
    public static class clsToolFunctions
    {
        /// <summary>
        /// Returns the text up to the separator and removes it together with the separator from text;
        /// without separator the whole text is returned and text becomes empty.
        /// </summary>
        public static string NextString(ref string text, string separator)
        {
            string res;
            int pos = text.IndexOf(separator, StringComparison.Ordinal);
            if (pos < 0)
            {
                res = text;
                text = "";
            }
            else
            {
                res = text.Substring(0, pos);
                text = text.Substring(pos + separator.Length);
            }
            return res;
        }

        public static int ToInt(object value, int defvalue)
        {
            int res;
            return (value != null && int.TryParse(value.ToString(), out res)) ? res : defvalue;
        }

        public static T ParseEnum<T>(string value, T defvalue) where T : struct
        {
            T res;
            return Enum.TryParse<T>(value, true, out res) ? res : defvalue;
        }
    }

    /// <summary>
    /// Event arguments carrying one value that can't be changed.
    /// </summary>
    public class clsReadonlyEventArgs<T> : EventArgs
    {
        private readonly T m_Parameter;

        public clsReadonlyEventArgs(T parameter)
        {
            m_Parameter = parameter;
        }

        public T Parameter
        {
            get { return m_Parameter; }
        }
    }
}
