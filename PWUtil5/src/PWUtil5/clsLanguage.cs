using System;
using System.Windows.Forms;

namespace PWUtil5
{
   /// <summary>
   /// Sprachdateien (INI) einer Komponente; die Arbeit macht PWUtil.Language.Classes.Language.
   /// </summary>
   public class clsLanguage : PWUtil.Language.Classes.Language, IDisposable
   {
      /// <param name="path">Programmpfad; die Dateien liegen in path\LANGUAGE oder in path</param>
      /// <param name="langdesfile">Basisname der Sprachdateien, z.B. "PWFDTLNG"</param>
      public clsLanguage(string path, string langdesfile, string helpfile, string defext = "GER", string defname = "Deutsch", int lcid = 1031)
         : base(path, langdesfile, defext, defname, lcid)
      {
      }

      /// <summary>Sprachdateien im Programmpfad des QuaneVel (quanevel.Path).</summary>
      public clsLanguage(PWID.Interfaces.IQuaneVelSystemInformation quanevel, string langdesfile, string helpfile, string defext = "GER", string defname = "Deutsch", int lcid = 1031)
         : this(quanevel.Path, langdesfile, helpfile, defext, defname, lcid)
      {
      }

      public bool SetLanguageLcid(int lcid) { return SetLanguageLCID(lcid); }

      /// <summary>raiseevent false: LanguageChanged bleibt aus, die Auswahl wechselt trotzdem.</summary>
      public bool SetLanguageLcid(int lcid, bool raiseevent)
      {
         bool suppress = SuppressLanguageChangeEvent;
         SuppressLanguageChangeEvent = suppress || !raiseevent;
         try { return SetLanguageLCID(lcid); }
         finally { SuppressLanguageChangeEvent = suppress; }
      }

      public int SelectedLCID { get { return SelectedLanguage.LCID; } }

      public void Dispose() { }
   }

   /// <summary>
   /// Übersetzt die Texte eines Steuerelementbaums mit einem clsLanguage.
   /// </summary>
   public class clsControlLanguageHelper : PWUtil.Language.Classes.ControlLanguageHelper
   {
      public clsControlLanguageHelper(clsLanguage language, Control parent, ToolTip tooltip = null)
         : base(language, parent, tooltip)
      {
      }
   }
}
