/*
 * Finds the available languages from description files, keeps one of them selected, and serves
 * translated strings from the selected file's INI sections. Construction scans the folder, builds
 * the LanguageDescription list and selects the default extension, adding an entry without a file
 * if none matches. Selecting a language copies its file, extension and help file name into fields
 * and raises LanguageChanged. ControlLanguageHelper instances use that event to retranslate.
 * GetString can also append entries for missing keys when GenerateLangFile is on.
 */
using System;
using System.IO;
using System.Windows.Forms;
using System.Collections.Generic;
using PWUtil.Language.Classes.General;

namespace PWUtil.Language.Classes
{
	public class Language
	{
        private const string MAINSECTION = "Main";        
        #region Statische Methoden

        /// <summary>
        /// Replaces %s1 with the first argument, %s2 with the second and so on, then turns the two
        /// characters backslash and n into a real newline; e.g. "Saved %s1 of %s2" with "3" and "5"
        /// gives "Saved 3 of 5".
        /// </summary>
        public static string FillString(string text, params string[] filllist)
        {
            if (filllist != null)
            {
                int i = 1;
                foreach (string s in filllist)
                {
                    text = text.Replace("%s" + i.ToString(), s);
                    i++;
                }
            }
            return text.Replace("\\n", "\n"); ;
        }
        #endregion

        #region Dynamische Variablen
        private List<LanguageDescription> m_LanguageList;

        private int m_LangIndex;
        
        /// <summary>
        /// Empty for the entry without a file, which makes GetString return defaults without
        /// touching any file.
        /// </summary>
        private string m_LangFile = "";
        private string m_LangExtension = "";
        private string m_HelpFile = "";
        private bool m_GenerateLangFile;
        /// <summary>
        /// When true, SetLanguage still changes the selection but listeners are not told, so forms
        /// keep their old texts until Update is called.
        /// </summary>
        private bool m_SuppressLanguageChangedEvent;
        #endregion

        #region Events
        public event EventHandler LanguageChanged;        
        #endregion

        #region Events-Rasiseer
        protected virtual void OnLanguageChanged(EventArgs e)
        {
            if (m_SuppressLanguageChangedEvent == false)
            {
                if (LanguageChanged != null)
                {
                    LanguageChanged(this, e);
                }
            }
        }
        #endregion                
        #region Constructor

        /// <summary>
        /// defext, defname and lcid name the language to select first and describe the entry
        /// created for it when no file matches.
        /// </summary>
        public Language(string path, string filename, string defext = "GER", string defname = "Deutsch", int lcid = 1031)
        {
            m_LanguageList = new List<LanguageDescription>();
            InitialiseLanguageSupport(path, filename, defext, defname, lcid);            
        }

        
        #endregion

        #region Methoden

        private void InitialiseLanguageSupport(string path, string langdesfile, string defext, string defname, int lcid)
        {


            // Prefers a LANGUAGE subfolder and uses path itself only when that folder does not
            // exist.
            string langpath = System.IO.Path.Combine(path, "LANGUAGE");
            int selindex = -1;
            // Help file for description files without a Help key; base name "App" gives
            // "AppGER.CHM".
            string deffile = langdesfile + "GER.CHM";

            if (!Directory.Exists(langpath))
            {
                langpath = path;                
            }
            // Every file named after the base name with any extension is a candidate, e.g.
            // App.ENG, and its extension becomes the language code.
            string[] files = System.IO.Directory.GetFiles(langpath, langdesfile + ".*");

            foreach (string file in files)
            {
                string name = IniFile.ReadValue(file, MAINSECTION, "Language", "");
                // A candidate counts only if its Main section has a non-empty Language key and a
                // File key equal to its own file name, ignoring case.
                if (name != "" && Path.GetFileName(file).ToUpper() == IniFile.ReadValue(file, MAINSECTION, "File", "").ToUpper())
                {
                    // LCID is parsed as hexadecimal, so "407" becomes 1031, and a missing key
                    // gives 0.
                    LanguageDescription description = new LanguageDescription(name, file, IniFile.ReadValue(file, MAINSECTION, "Help", deffile), Convert.ToInt32(IniFile.ReadValue(file, MAINSECTION, "LCID", "0"), 16));
                    // Case-sensitive against the uppercased extension, so defext only matches a
                    // file when given in upper case; if several files match, the last one is
                    // selected.
                    if (description.FileExtension == defext)
                    {
                        selindex = m_LanguageList.Count;
                    }
                    m_LanguageList.Add(description);
                }
            }

            // No file matched defext, so an entry with no file is added; its extension is passed
            // explicitly because there is no file name to take it from.
            if (selindex < 0)
            {
                LanguageDescription description = new LanguageDescription(defname, "", deffile, lcid, defext.ToUpper());
                selindex = m_LanguageList.Count;
                m_LanguageList.Add(description);
            }

            // Raises LanguageChanged during construction, before any handler can have subscribed.
            SetLanguage(selindex);
        }

        

        
        #endregion

        #region Eigenschaften

        /// <summary>
        /// Builds a new list on each call, in LanguageList order, so its indices can be passed to
        /// SetLanguage(int).
        /// </summary>
        public List<string> LanguageNameList
        {
            get
            {
                List<string> list = new List<string>();
                foreach (LanguageDescription lang in m_LanguageList)
                {
                    list.Add(lang.Name);
                }
                return list;
            }
        }


        public List<LanguageDescription> LanguageList
        {
            get { return m_LanguageList; }
        }

        /// <summary>
        /// Returns defvalue when the language has no file. With GenerateLangFile on, a missing key
        /// is told apart from one whose value equals the default by reading again with the sentinel
        /// ##FS##. Only then is a commented entry #name=#defvalue written to that section.
        /// </summary>
        public string GetString(string section, string name, string defvalue,params string[] filllist)
        {
            string text = defvalue;            

            if (m_LangFile != "")
            {
                text = IniFile.ReadValue(m_LangFile, section, name, defvalue);
                if (m_GenerateLangFile && text == defvalue && IniFile.ReadValue(m_LangFile, section, name,"##FS##") == "##FS##")
                {                    
                    IniFile.WriteValue(m_LangFile, section, "#" + name, "#" + defvalue);
                }
            }
            return FillString(text,filllist); 
        }

        
        public LanguageDescription SelectedLanguage
        {
            // The list is never empty after construction, since at least the entry without a file
            // is added.
            get { return m_LanguageList[m_LangIndex]; }
        }

        public int SelectedIndex
        {
            get { return m_LangIndex; }
        }


        public string SelectedExtension
        {
            get
            {
                return m_LangExtension;
            }
        }

        public string SelectedLanguageFile
        {
            get
            {
                return m_LangFile;
            }
        }

        public string HelpFile
        {
            get
            {
                return m_HelpFile;
            }
        }

        public bool GenerateLangFile
        {
            get
            {
                return m_GenerateLangFile;
            }
            set
            {
                m_GenerateLangFile = value;
            }
        }
        #endregion

        #region Public-Methoden

        /// <summary>
        /// Accepts the extension with or without a leading dot and compares case-sensitively;
        /// ".ENG" selects the ENG entry, while an unmatched code selects index 0 and returns false.
        /// </summary>
        public bool SetLanguage(string lang)
        {
            bool result = false;
            if(lang.StartsWith(".")){
                lang = lang.Substring(1);
            }
            for(int i = 0;i<m_LanguageList.Count;i++){
                LanguageDescription desc = m_LanguageList[i];
                if (desc.FileExtension == lang)
                {
                    result = SetLanguage(i);
                    break;
                }
            }
            if (!result && m_LanguageList.Count > 0)
            {
                SetLanguage(0);
            }
            return result;
        }

        public bool SetLanguage(int index)
        {
            bool result = false;
            // An index outside the list selects entry 0 instead and returns false; each successful
            // call raises LanguageChanged, even when the index is unchanged.
            if (index >= 0 & index < m_LanguageList.Count)
            {
                result = true;                
                m_LangIndex = index;
                m_LangFile = m_LanguageList[index].FileName;
                m_LangExtension = m_LanguageList[index].FileExtension;
                m_HelpFile = m_LanguageList[index].HelpFileName;

                OnLanguageChanged(new EventArgs());
            }
            else if (m_LanguageList.Count > 0)
            {
                SetLanguage(0);
            }
            return result;
        }        
        #endregion
        /// <summary>
        /// Does not stop at the first match, so with several matches each one is selected in turn,
        /// each raising LanguageChanged, and the last stays selected; no match leaves the selection
        /// unchanged.
        /// </summary>
        public bool SetLanguageLCID(int lcid)
        {
            bool result = false;

            for (int i = 0; i < m_LanguageList.Count; i++)
            {
                if (m_LanguageList[i].LCID == lcid)
                {
                    result = SetLanguage(i);
                }
            }
            return result;
        }

        public bool SuppressLanguageChangeEvent
        {
            get
            {
                return this.m_SuppressLanguageChangedEvent;
            }
            set
            {
                this.m_SuppressLanguageChangedEvent = value;                
            }
        }
    }
}
