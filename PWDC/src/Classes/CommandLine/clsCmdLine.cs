/*
 * Parses a Windows command line into named switches, which callers look up by name with case
 * ignored. The constructor drops the program path and then reads the rest token by token. Tokens
 * starting with '-' or '/' become entries, and their value comes from '=' or from the next token,
 * with surrounding quotes removed. Other tokens are skipped. A repeated switch keeps only its last
 * value, because AddEntry replaces any earlier match.
 */
#region using...

using System;
using System.Collections.Generic;

using PWBaseAddin.BaseClasses;

using PWDC.Classes.General;

#endregion



namespace PWDC.Classes.CommandLine
{
    public class clsCmdLine : clsBaseClass
    {
        private List<clsCmdLineEntry> m_List;

        /// <summary>
        /// Environment.CommandLine still begins with the program path, which the other constructor
        /// skips.
        /// </summary>
        public clsCmdLine()
            : this(Environment.CommandLine)
        {
        }

        public clsCmdLine(string cmdline)
        {
            string Name = "";
            string Value = "";

            // The program path is skipped: up to the closing quote if it is quoted, otherwise up
            // to the first space.
            if (cmdline.Substring(0, 1) == "\"")
            {
                cmdline = cmdline.Substring(1);
                clsToolFunctions.NextString(ref cmdline, "\"");
            }
            else
            {
                clsToolFunctions.NextString(ref cmdline, " ");
            }

            m_List = new List<clsCmdLineEntry>();

            cmdline = cmdline.Trim();
            while (cmdline != "")
            {
                cmdline = cmdline.Trim();
                Name = clsToolFunctions.NextString(ref cmdline, " ");

                if ((Name.Substring(0, 1) == "-") || (Name.Substring(0, 1) == "/"))
                {
                    Name = Name.Substring(1, Name.Length - 1);
                    if (Name != "")
                    {
                        if (Name.Contains("="))
                        {
                            Value = Name;
                            Name = clsToolFunctions.NextString(ref Value, "=");
                        }
                        else
                        {
                            Value = clsToolFunctions.NextString(ref cmdline, " ");
                            if (Value != "")
                            {
                                // case: /Dashboard sdasdasd (next parameter without quotes) => put back
                                if (Value.Substring(0, 1) == "-" || Value.Substring(0, 1) == "/")
                                {
                                    // Example: '/Dashboard -Mode=Fast' yields Dashboard with an
                                    // empty value, and then Mode with value Fast from the '='
                                    // split.
                                    cmdline = Value + " " + cmdline;
                                    Value = "";
                                }
                            }
                        }

                        // A quoted value that the space split broke apart is put back together.
                        // For /Path "C:\a b" the token "C:\a (with its opening quote) is joined
                        // with the rest up to the closing quote, then both quotes are cut off,
                        // giving C:\a b. A lone quote gives an empty value.
                        if (Value != "" && Value != null && Value.Substring(0, 1) == "\"")
                        {
                            
							// case "bla bla"
							if (Value.Length > 1 && Value.Substring(Value.Length - 1, 1) != "\"")
                            {
								Value = Value + " " + clsToolFunctions.NextString(ref cmdline, "\"") + "\"";
							}
							
							Value = Value.Substring(1, Value.Length - 1);
							
							if (Value.Length > 0)
							{
								Value = Value.Substring(0, Value.Length - 1);
							}
                        }
                        AddEntry(new clsCmdLineEntry(Name, Value));
                    }
                }
            }
        }


        /// <summary>
        /// Releases all managed resources
        /// </summary>
        /// <param name="disposing"> Release managed resources, too</param>
        protected override bool Dispose(bool disposing)
        {
            m_List = null;
            return base.Dispose(disposing);
        }


        /// <summary>
        /// Returns the first entry whose name matches with case ignored, or null when the switch
        /// was not given.
        /// </summary>
        public clsCmdLineEntry GetCmdLineEntry(string name)
        {
            clsCmdLineEntry entry = null;

            foreach (clsCmdLineEntry tempentry in m_List)
            {
                if (tempentry.Name.Equals(name, StringComparison.OrdinalIgnoreCase) == true)
                {
                    entry = tempentry;
                    break;
                }
            }

            return entry;
        }

        /// <summary>
        /// The replaced entry is removed and the new one appended, so a redefined switch moves to
        /// the end of the list.
        /// </summary>
        public void AddEntry(clsCmdLineEntry entry)
        {
            clsCmdLineEntry delentry = GetCmdLineEntry(entry.Name);

            if (delentry != null)
            {
                m_List.Remove(delentry);
            }

            m_List.Add(entry);
        }

        public void AddEntry(string name, string value)
        {
            AddEntry(new clsCmdLineEntry(name, value));
        }

        public int Count
        {
            get { return m_List.Count; }
        }
    }
}
