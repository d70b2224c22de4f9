/*
 * Parses a command-line string into named switches with optional values and skips the leading
 * program token. The constructor walks the text token by token. Each "-name", "/name",
 * "-name=value" or "-name value" becomes an entry passed to AddEntry, which keeps names unique
 * ignoring case, so the last occurrence wins. GetCmdLineEntry looks entries up by name ignoring
 * case and returns null when the name is absent.
 */
using System;
using PWUtil5;
using System.Collections.Generic;

namespace PWUpdateInstaller.Classes
{
    public class clsCmdLine : clsBase
    {
        /// <summary>
        /// Parsed switches in insertion order; no two share a name when compared ignoring case.
        /// </summary>
        private List<clsCmdLineEntry> m_List;

        /// <summary>
        /// Parses the current process's own command line.
        /// </summary>
        public clsCmdLine()
            : this(Environment.CommandLine)
        {
        }

        public clsCmdLine(String cmdline)
        {
            String strName = "";
            String strValue = "";

            // The first token is the executable path, which may contain spaces when quoted, so it
            // is consumed up to the closing quote rather than the first space; its text is
            // discarded.
            if (cmdline.Substring(0, 1) == "\"")
            {
                cmdline = cmdline.Substring(1);
                clsStringUtil.NextString(ref cmdline, "\"");
            }
            else
            {
                clsStringUtil.NextString(ref cmdline, " ");
            }

            m_List = new List<clsCmdLineEntry>();

            cmdline = cmdline.Trim();
            while (cmdline != "")
            {
                cmdline = cmdline.Trim();
                strName = clsStringUtil.NextString(ref cmdline, " ");
                // Tokens that start with neither '-' nor '/' produce no entry, so bare arguments
                // are dropped.
                if ((strName.Substring(0, 1) == "-") ||
                    (strName.Substring(0, 1) == "/"))
                {
                    strName = strName.Substring(1);
                    if (strName != "")
                    {
                        // Inline form: "-mode=fast" splits at the first '=' into name "mode" and
                        // value "fast".
                        if (strName.Contains("="))
                        {
                            strValue = strName;
                            strName = clsStringUtil.NextString(ref strValue, "=");
                        }
                        else
                        {
                            strValue = clsStringUtil.NextString(ref cmdline, " ");
                            if (strValue != "")
                            {
                                // A following token that itself begins with '-' or '/' is the next
                                // switch, not a value, so it is pushed back onto the remaining
                                // text and this switch gets an empty value.
                                if ((strValue.Substring(0, 1) == "-") || (strValue.Substring(0, 1) == "/"))
                                {
                                    cmdline = strValue + " " + cmdline;
                                    strValue = "";
                                }
                            }
                        }

                        if (strValue != "")
                        {
                            if (strValue != "")
                            {
                                // A quoted value broken at a space, e.g. `"C:\My` from `/path
                                // "C:\My Dir"`, is rejoined with the text up to the next quote and
                                // its closing quote is restored; the outer quotes are then
                                // stripped, giving C:\My Dir.
                                if (strValue.Substring(0, 1) == "\"")
                                {
                                    //starts with '"'
                                    if (strValue.Length > 1)
                                    {
                                        if (strValue.Substring(strValue.Length - 1, 1) != "\"")
                                        {
                                            strValue = strValue + " " + clsStringUtil.NextString(ref cmdline, "\"") + "\"";
                                        }
                                    }
                                    strValue = strValue.Substring(1);
                                    if (strValue.Length > 0)
                                    {
                                        strValue = strValue.Substring(0, strValue.Length - 1);
                                    }
                                }
                            }
                        }

                        // Goes through AddEntry, so a repeated switch replaces the earlier one.
                        AddEntry(new clsCmdLineEntry(strName, strValue));
                    }
                }
            }
        }

        protected override bool Dispose(Boolean disposing)
        {
            m_List = null;
            return base.Dispose(disposing);
        }

        /// <summary>
        /// Linear search that ignores case; returns the first match, or null if there is none.
        /// </summary>
        public clsCmdLineEntry GetCmdLineEntry(String name)
        {
            clsCmdLineEntry entry = null;

            foreach (clsCmdLineEntry entryitem in m_List)
            {
                if (entryitem.Name.Equals(name,StringComparison.OrdinalIgnoreCase))
                {
                    entry = entryitem;
                    break;
                }
            }
            return entry;
        }

        /// <summary>
        /// Replace-then-append: any entry with the same name is removed first, so the new one ends
        /// up last in the list.
        /// </summary>
        public void AddEntry(clsCmdLineEntry entry)
        {
            clsCmdLineEntry item = GetCmdLineEntry(entry.Name);

            if (item != null)
            {
                m_List.Remove(item);
            }
            m_List.Add(entry);
        }

        public void AddEntry(String name, String value)
        {
            AddEntry(new clsCmdLineEntry(name, value));
        }

        public Int32 Count
        {
            get { return m_List.Count; }
        }
    }
}
