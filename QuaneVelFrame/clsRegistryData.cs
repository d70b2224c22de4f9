using System;
using System.IO;
using Microsoft.Win32;

namespace QuaneVelFrame
{
    /// <summary>
    /// Puts the installer's values of a .reg-style file in place: every value that is missing is written,
    /// values already there are kept, but for those naming the installation folder: $(QuaneVelPath) becomes the given folder.
    /// </summary>
    internal static class clsRegistryData
    {
        public static void Apply(string file, string path)
        {
            RegistryKey key = null;
            foreach (string raw in File.ReadAllLines(file))
            {
                string line = raw.Trim();
                if (line.StartsWith("["))
                {
                    if (key != null) key.Close();
                    string name = line.Trim('[', ']');
                    int i = name.IndexOf('\\');
                    RegistryKey root = name.Substring(0, i) == "HKEY_CURRENT_USER" ? Registry.CurrentUser : Registry.LocalMachine;
                    key = root.CreateSubKey(name.Substring(i + 1));
                }
                else if (line.StartsWith("\"") && key != null)
                {
                    int i = line.IndexOf("\"=\"");
                    string name = line.Substring(1, i - 1);
                    string value = line.Substring(i + 3, line.Length - i - 4).Replace("\\\\", "\\").Replace("\\\"", "\"");
                    if (key.GetValue(name) == null || value.Contains("$(QuaneVelPath)")) key.SetValue(name, value.Replace("$(QuaneVelPath)", path));
                }
            }
            if (key != null) key.Close();
        }
    }
}
