/*
 * Holds one parsed command-line switch as a read-only name and value pair, both set once in the
 * constructor. clsCmdLine matches entries on Name with case ignored.
 */
#region using...

using PWBaseAddin.BaseClasses;

using PWDC.Classes.General;

#endregion

namespace PWDC.Classes.CommandLine
{

    public class clsCmdLineEntry : clsBaseClass
    {

        #region private variables...
        private string m_Name = "";
        private string m_Value = "";
        #endregion

        #region constructor...
        //--------------

        public clsCmdLineEntry(string name, string value)
        {
            // The value is stored as given; for a switch with no value, clsCmdLine passes an empty
            // string.
            m_Name = name;
            m_Value = value;
        }

        //--------------
        #endregion

        #region public properties...
        //---------------


        public string Name
        {
            get { return m_Name; }
        }
        public string Value
        {
            get { return m_Value; }
        }

        //---------------
        #endregion

    }
}
