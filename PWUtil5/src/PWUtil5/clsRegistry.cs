/*
 * Wraps registry reads and writes that take a root key, a main and a sub path, and a default.
 * Combine joins the two paths, so callers may pass the main path with or without a trailing
 * backslash. The overload with a ref found flag reads with a null default to tell a stored value
 * from a missing one. clsInifile reads INI files line by line.
 */
using System;
using Microsoft.Win32;

namespace PWUtil5
{
   /// <summary>
   /// Registry-Zugriffe; Fehler werden geschluckt und liefern den Defaultwert bzw. false.
   /// </summary>
   public static class clsRegistry
   {
      /// <summary>
      /// Example: ("SOFTWARE\\A\\", "B") gives "SOFTWARE\\A\\B". With a null or empty subsection,
      /// only the trailing backslashes are cut, giving "SOFTWARE\\A".
      /// </summary>
      private static string Combine(string mainsection, string subsection)
      {
         if (String.IsNullOrEmpty(subsection)) return mainsection.TrimEnd('\\');
         return mainsection.TrimEnd('\\') + "\\" + subsection;
      }

      public static object GetRegValue(RegistryKey hKey, string mainsection, string subsection, string key, object defval)
      {
         try
         {
            using (RegistryKey k = hKey.OpenSubKey(Combine(mainsection, subsection)))
            {
               // OpenSubKey gives null for a missing key, and GetValue gives null for a missing
               // value, so both cases end in defval.
               object value = k == null ? null : k.GetValue(key);
               return value ?? defval;
            }
         }
         catch (Exception)
         {
            return defval;
         }
      }

      /// <summary>found: true when the key holds the value.</summary>
      public static object GetRegValue(RegistryKey hKey, string mainsection, string subsection, string key, object defval, ref bool found)
      {
         // A null default lets a missing value be told apart from a stored value that happens to
         // equal defval.
         object value = GetRegValue(hKey, mainsection, subsection, key, null);
         found = value != null;
         return value ?? defval;
      }

      public static string GetRegValueString(RegistryKey hKey, string mainsection, string subsection, string key, string defval)
      {
         // Convert.ToString turns null into "", so a missing value with a null defval gives ""
         // rather than null.
         return Convert.ToString(GetRegValue(hKey, mainsection, subsection, key, defval));
      }

      public static bool SetRegValue(RegistryKey hKey, string mainsection, string subsection, string key, object value)
      {
         try
         {
            // CreateSubKey opens the path with write access and creates any missing part of it.
            using (RegistryKey k = hKey.CreateSubKey(Combine(mainsection, subsection)))
            {
               k.SetValue(key, value);
            }
            return true;
         }
         catch (Exception)
         {
            return false;
         }
      }

      /// <summary>Wie GetSetting von VB, aber unter HKCU\mainpath statt unter "VB and VBA Program Settings".</summary>
      public static string GetSettingExt(string mainpath, string section, string key, string defval)
      {
         return GetRegValueString(Registry.CurrentUser, mainpath, section, key, defval);
      }

      public static void SaveSettingExt(string mainpath, string section, string key, string value)
      {
         SetRegValue(Registry.CurrentUser, mainpath, section, key, value);
      }

      /// <summary>Namen der Unterschlüssel (1-basierte VB-Collection), Nothing wenn der Schlüssel fehlt.</summary>
      public static Microsoft.VisualBasic.Collection EnumerateSections(RegistryKey hKey, string section)
      {
         try
         {
            using (RegistryKey k = hKey.OpenSubKey(section, false))
            {
               if (k == null) return null;
               Microsoft.VisualBasic.Collection col = new Microsoft.VisualBasic.Collection();
               foreach (string name in k.GetSubKeyNames()) col.Add(name);
               return col;
            }
         }
         catch (Exception)
         {
            return null;
         }
      }

      /// <summary>action 0 = lesen, 1 = schreiben; true wenn das Öffnen nicht scheitert.</summary>
      public static bool RegActionAllowed(RegistryKey hKey, string subkey, short action)
      {
         try
         {
            // Opens writable only when action is 1. A missing key yields null and still counts as
            // allowed; only an exception, such as denied access, gives false.
            RegistryKey k = hKey.OpenSubKey(subkey, action == 1);
            if (k != null) k.Close();
            return true;
         }
         catch (Exception)
         {
            return false;
         }
      }
   }

   /// <summary>
   /// Liest INI-Dateien (verwaltet, ohne Windows-API).
   /// </summary>
   public static class clsInifile
   {
      public static string GetSettingIni(string filename, string section, string key, string defval)
      {
         if (!System.IO.File.Exists(filename)) return defval;
         bool insection = false;
         foreach (string raw in System.IO.File.ReadAllLines(filename, System.Text.Encoding.Default))
         {
            string line = raw.Trim();
            if (line.StartsWith("["))
            {
               // Every header switches the state, so a key matches only inside the named section.
               // Brackets and spaces are trimmed and case is ignored, e.g. "[ Main ]" matches
               // "main".
               insection = string.Equals(line.Trim('[', ']').Trim(), section, StringComparison.OrdinalIgnoreCase);
               continue;
            }
            int pos = line.IndexOf('=');
            // pos > 0 skips lines without '=' or starting with it. The first matching key wins,
            // and its value is returned trimmed.
            if (insection && pos > 0 && string.Equals(line.Substring(0, pos).Trim(), key, StringComparison.OrdinalIgnoreCase))
            {
               return line.Substring(pos + 1).Trim();
            }
         }
         return defval;
      }
   }
}
