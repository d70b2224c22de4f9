/*
 * Name/value pair produced by the command-line parser; both are set at construction and exposed
 * read-only.
 */
using System;
using PWUtil5;

namespace PWUpdateInstaller.Classes
{
    public class clsCmdLineEntry : clsBase
    {
        private String m_Name = "";
        private String m_Value = "";

        public clsCmdLineEntry(String name, String value)
        {
            m_Name = name;
            m_Value = value;
        }

        public String Name
        {
            get { return m_Name; }
        }

        public String Value
        {
            get { return m_Value; }
        }
    }
}
