// Stand-in for the Windows kernel32 functions GetPrivateProfileString and WritePrivateProfileString:
// reads and writes INI files in managed code (sections and keys matched without case).
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace Kernel32
{
    public static class ProfileString
    {
        static readonly Encoding Ansi = Encoding.GetEncoding(1252);

        static List<string> Load(string path)
        {
            if (!File.Exists(path)) return new List<string>();
            using (var reader = new StreamReader(path, Ansi, true))
                return new List<string>(reader.ReadToEnd().Replace("\r\n", "\n").Split('\n'));
        }

        static string Section(string line)
        {
            line = line.Trim();
            return line.StartsWith("[") && line.IndexOf(']') > 0 ? line.Substring(1, line.IndexOf(']') - 1).Trim() : null;
        }

        // Index of the section header, and the end (exclusive) of its lines.
        static int Find(List<string> lines, string section, out int end)
        {
            int start = -1;
            end = lines.Count;
            for (int i = 0; i < lines.Count; i++)
            {
                string s = Section(lines[i]);
                if (s == null) continue;
                if (start >= 0) { end = i; break; }
                if (string.Equals(s, section, StringComparison.OrdinalIgnoreCase)) start = i;
            }
            return start;
        }

        static int FindKey(List<string> lines, int start, int end, string key)
        {
            for (int i = start + 1; i < end; i++)
            {
                int eq = lines[i].IndexOf('=');
                if (eq > 0 && string.Equals(lines[i].Substring(0, eq).Trim(), key, StringComparison.OrdinalIgnoreCase)) return i;
            }
            return -1;
        }

        /// <summary>
        /// A null section or key gives the default value here, unlike Windows, where a null section
        /// fills the buffer with all section names and a null key with all key names of the
        /// section, each ended by a null character.
        /// </summary>
        public static int GetPrivateProfileString(string section, string key, string def, StringBuilder retVal, int size, string filePath)
        {
            var lines = Load(filePath);
            int start = Find(lines, section, out int end);
            int k = start < 0 ? -1 : FindKey(lines, start, end, key);
            string value = k < 0 ? (def ?? "") : lines[k].Substring(lines[k].IndexOf('=') + 1).Trim();
            if (value.Length > 1 && (value[0] == '"' || value[0] == '\'') && value[value.Length - 1] == value[0])
                value = value.Substring(1, value.Length - 2);
            if (value.Length > size - 1) value = value.Substring(0, Math.Max(size - 1, 0));
            retVal.Clear().Append(value);
            return value.Length;
        }

        /// <summary>
        /// A failed write throws from File.WriteAllText here, where the Windows function returns
        /// zero instead of throwing.
        /// </summary>
        public static long WritePrivateProfileString(string section, string key, string val, string filePath)
        {
            var lines = Load(filePath);
            while (lines.Count > 0 && lines[lines.Count - 1] == "") lines.RemoveAt(lines.Count - 1);
            int start = Find(lines, section, out int end);
            if (start < 0)
            {
                if (key == null || val == null) return 1;
                lines.Add("[" + section + "]");
                start = lines.Count - 1;
                end = lines.Count;
            }
            if (key == null) lines.RemoveRange(start, end - start);
            else
            {
                int k = FindKey(lines, start, end, key);
                if (val == null) { if (k >= 0) lines.RemoveAt(k); }
                else if (k >= 0) lines[k] = key + "=" + val;
                else lines.Insert(end, key + "=" + val);
            }
            File.WriteAllText(filePath, string.Join("\r\n", lines) + "\r\n", Ansi);
            return 1;
        }
    }
}
