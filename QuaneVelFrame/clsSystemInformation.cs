/*
 * Answers questions about the installation from a fixed HKLM key and falls back to the program
 * folder. Every property access reads the registry again. The Key properties create their key when
 * it is missing and return a newly opened key each time.
 */
using System;
using System.IO;
using Microsoft.Win32;
using PWID.Interfaces;

namespace QuaneVelFrame
{
    /// <summary>
    /// The installation as the registry describes it (see QuaneVelFrame.reg). Paths end with a separator.
    /// </summary>
    internal class clsSystemInformation : IQuaneVelSystemInformation
    {
        public const string CREGPATH = "SOFTWARE\\QuaneVel\\QuaneVel 4.0\\";

        private static string Value(string name, string def)
        {
            // A missing key makes the ?. chain null, which ?? turns into def. A missing value gets
            // def from GetValue itself.
            return Convert.ToString(Registry.LocalMachine.OpenSubKey(CREGPATH)?.GetValue(name, def) ?? def);
        }

        public string Path => AppDomain.CurrentDomain.BaseDirectory;
        public string LocalMachineRegistryPath => CREGPATH;
        public string LocalMachineRegistryCorePath => CREGPATH;
        public string CurrentUserRegistryPath => CREGPATH;
        /// <summary>
        /// CreateSubKey opens the key with write access, unlike the read-only OpenSubKey in Value.
        /// </summary>
        public RegistryKey KeyMain => Registry.LocalMachine.CreateSubKey(CREGPATH);
        public RegistryKey KeySettings => Registry.CurrentUser.CreateSubKey(CREGPATH + "Settings");
        public RegistryKey KeyAddins => Registry.LocalMachine.CreateSubKey(CREGPATH + "PWADDIN");
        public string CommonAppSettingsPath => Value("CommonAppSettingsPath", Path);
        public string XMLSchemaPath => Value("XMLSchemaPath", Path);
        public string XSLTemplatePath => Value("XSLTemplatePath", Path);
        public string TemplatePath => Value("TemplatePath", Path);
        /// <summary>
        /// Defaults to 1031. A stored value that is not an integer makes int.Parse throw.
        /// </summary>
        public int Language => int.Parse(Value("Language", "1031"));
    }
}
