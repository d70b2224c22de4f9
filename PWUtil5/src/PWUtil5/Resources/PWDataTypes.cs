/*
 * Defines the XML element and attribute names that the data reader and writer both use, and the
 * data type enumeration whose member names, through ToString, fill and are matched against the
 * dataType attribute.
 */
using System.Windows.Forms;


namespace PWUtil5.Resources {
    internal static class Consts
    {
        public const string CELEMENT_ROOT       = "PWData";
        public const string CELEMENT_HEADER     = "PWDataHeader";
        public const string CELEMENT_DATA       = "PWDataItem";
        public const string CELEMENT_VALUE      = "Value";
        public const string CATTRIBUTE_NAME     = "name";
        public const string CATTRIBUTE_DATATYPE = "dataType";
        public const string CATTRIBUTE_VERSION  = "version";
     }


    /// <summary>
    /// List of all supported data types.
    /// </summary>
    public enum enumPWDatatype
    {
        /// <summary>
        /// Only member names reach the file, so renaming a member stops existing files from
        /// matching.
        /// </summary>
        PWString    = 1,
        PWDate      = 2,
        PWByteArray = 3,
        PWInt32     = 4,
        PWInt64     = 5,
        PWBoolean   = 6,
        PWIcon      = 7,
        PWBitmap    = 8
    }
}
