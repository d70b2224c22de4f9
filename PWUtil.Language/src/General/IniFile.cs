/*
 * Reads, writes and deletes single keys in INI-format files by forwarding to
 * Kernel32.ProfileString. Language uses it both for the language description files and for looking
 * up translated strings.
 */
using System.Text;
using System.Runtime.InteropServices;

namespace PWUtil.Language.Classes.General
{
    static class IniFile
    {
        #region API

        // kernel32's profile-string functions come from the stand-in in stubs/Kernel32.
        private static long WritePrivateProfileString(string section, string key, string val, string filePath) => Kernel32.ProfileString.WritePrivateProfileString(section, key, val, filePath);

        private static int GetPrivateProfileString(string section, string key, string def, System.Text.StringBuilder retVal, int size, string filePath) => Kernel32.ProfileString.GetPrivateProfileString(section, key, def, retVal, size, filePath);
        #endregion


        public static void DeleteValue(string path, string section, string key)
        {            
            // A null value follows WritePrivateProfileString's convention for removing the key.
            WritePrivateProfileString(section, key, null, path);
        }

        public static void WriteValue(string path, string section, string Key, string Value)
        {
            WritePrivateProfileString(section, Key, Value, path);            
        }

        public static string ReadValue(string path, string Section, string Key, string devvalue)
        {
            System.Text.StringBuilder returnedString = new System.Text.StringBuilder(2048);

            // Values longer than the 2047 characters passed as size come back cut off; devvalue is
            // what comes back when the key is absent.
            GetPrivateProfileString(Section, Key, devvalue, returnedString, 2047, path);

            return returnedString.ToString();
        }        
    }
}
