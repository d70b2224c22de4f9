/*
 * File-name and file-system helpers that split paths at either slash, test extensions, probe
 * whether another handle holds a file, and grant everyone full control of a file.
 */
using System;
using System.IO;
using System.Security.AccessControl;
using System.Security.Principal;

namespace PWUtil5
{
   /// <summary>
   /// Datei-Hilfsfunktionen.
   /// </summary>
   public static class clsFile
   {
      /// <summary>Endung ohne Punkt, z.B. "PW5"; "" auch für Nothing (ein neues Projekt hat noch keinen Namen).</summary>
      public static string GetExtension(string filename)
      {
         // A null name makes Path.GetExtension return null, which becomes ""; "a.PW5" gives ".PW5"
         // and then "PW5".
         string ext = Path.GetExtension(filename) ?? "";
         return ext.StartsWith(".") ? ext.Substring(1) : ext;
      }

      /// <summary>Verzeichnis mit abschließendem Backslash.</summary>
      public static string GetPath(string filename)
      {
         // Both separators count: "C:\a\b.pw5" gives "C:\a\", and a name without a separator gives
         // "". StripPath cuts this prefix off, leaving "b.pw5".
         int pos = filename.LastIndexOfAny(new char[] { '\\', '/' });
         return pos < 0 ? "" : filename.Substring(0, pos + 1);
      }

      /// <summary>Dateiname ohne Pfad.</summary>
      public static string StripPath(string filename)
      {
         return filename.Substring(GetPath(filename).Length);
      }

      public static bool FileExist(string filename)
      {
         return File.Exists(filename);
      }

      /// <summary>Vorlagen: TP5 und TPW.</summary>
      public static bool IsTemplateExtension(string ext)
      {
         // Accepts the extension with or without a dot and in any case, so ".tpw" matches.
         ext = ext.TrimStart('.').ToUpper();
         return ext == "TP5" || ext == "TPW";
      }

      public static bool IsFileLocked(string filename)
      {
         try
         {
            // An exclusive read-write open succeeds only when no other handle is open; the stream
            // is closed at once.
            using (new FileStream(filename, FileMode.Open, FileAccess.ReadWrite, FileShare.None)) { }
            return false;
         }
         catch (IOException)
         {
            // An IOException counts as locked only if the file exists, so a missing file returns
            // false.
            return File.Exists(filename);
         }
         catch (UnauthorizedAccessException)
         {
            return true;
         }
      }

      /// <summary>Gibt allen Benutzern Vollzugriff auf die Datei (Fehler werden ignoriert).</summary>
      public static bool AllowAllAccess(string filename)
      {
         try
         {
            FileSecurity sec = File.GetAccessControl(filename);
            // WorldSid is the Everyone group. The allow rule is added to the file's existing ACL,
            // and any failure returns false.
            sec.AddAccessRule(new FileSystemAccessRule(new SecurityIdentifier(WellKnownSidType.WorldSid, null), FileSystemRights.FullControl, AccessControlType.Allow));
            File.SetAccessControl(filename, sec);
            return true;
         }
         catch (Exception)
         {
            return false;
         }
      }
   }
}
