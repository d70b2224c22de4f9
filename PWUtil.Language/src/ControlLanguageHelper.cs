/*
 * Translates a Windows Forms control tree through a Language object. On initialization it walks
 * the tree once and stores each control's original text in DefaultCol. Whenever the language
 * changes it walks the tree again and replaces those texts with strings looked up under the
 * parent's type name. Each control goes to a translator picked by its exact runtime type from a
 * static registry shared by all helpers, with the standard translator as fallback. Translators
 * call back into SaveControlDefault, UpdateControl and GetString to recurse and look up text.
 * Initialize must run before Update has any effect.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Windows.Forms;
using PWUtil.Language.Classes.Translator;
using System.ComponentModel;
using PWUtil.Language.Classes.General;

namespace PWUtil.Language.Classes
{
    public class ControlLanguageHelper : BaseClass
    {
        #region Dynamische Variablen


        /// <summary>
        /// Maps a lookup key, usually a control or item name or a name plus suffix, to the text
        /// captured before any translation; Update translates from these stored originals, so one
        /// translation is never fed into the next.
        /// </summary>
        private Dictionary<string, string> m_DefaultCol;

        private Control m_Parent;
        /// <summary>
        /// Section name for every lookup in GetString; Initialize sets it to the parent's runtime
        /// type name, so a form class MainForm reads from section [MainForm].
        /// </summary>
        private string m_Name = "";
        private ToolTip m_Tooltip;
        private Language m_Language;
        /// <summary>
        /// Stays null until Initialize runs; Update treats null as "defaults not captured yet", and
        /// a second Initialize call skips the capture.
        /// </summary>
        private List<MarshalByRefObject> m_ExcludeControlList;



        #endregion
        #region statische Variablen

        /// <summary>
        /// Keyed by exact runtime type, so a class derived from ComboBox is not found here and goes
        /// to the standard translator.
        /// </summary>
        private static Dictionary<Type, TranslatorBase> m_TranslatorList;
        /// <summary>
        /// Static, so the instance property StandardTranslator replaces it for every helper.
        /// </summary>
        private static TranslatorStandard m_StandardTranslator;
        #endregion
        #region Events
        /// <summary>
        /// Raised after Update has rewritten the control tree, so callers can refresh texts the
        /// translators do not handle.
        /// </summary>
        public event EventHandler UpdateLanguage;
        #endregion
        #region Events-Rasiseer

        protected void OnUpdateLanguage(EventArgs e)
        {
            if (UpdateLanguage != null)
            {
                UpdateLanguage(this, e);
            }

        }
        #endregion

        #region Constructor
        /// <summary>
        /// MenuStrip and ToolStrip share one translator class but need separate entries because
        /// lookup uses exact types.
        /// </summary>
        static ControlLanguageHelper()
        {
            m_StandardTranslator = new TranslatorStandard();

            m_TranslatorList = new Dictionary<Type, TranslatorBase>();
            m_TranslatorList.Add(typeof(ComboBox), new TranslatorComboBox());
            m_TranslatorList.Add(typeof(ListView), new TranslatorListView());
            m_TranslatorList.Add(typeof(TabControl), new TranslatorTabControl());
            m_TranslatorList.Add(typeof(MenuStrip), new TranslatorToolStrip());
            m_TranslatorList.Add(typeof(ToolStrip), new TranslatorToolStrip());
        }

        /// <summary>
        /// With initialize false the caller must call Initialize later, optionally passing controls
        /// to exclude; until then Update does nothing.
        /// </summary>
        public ControlLanguageHelper(Language language, Control parent, ToolTip tooltip=null, bool initialize=true)
        {
            m_DefaultCol = new Dictionary<string, string>();

            m_Language = language;
            m_Parent = parent;
            m_Tooltip = tooltip;

            if (initialize)
            {
                Initialize();
            }
        } 
        #endregion        


        #region Destructor
        /// <summary>
        /// Unsubscribes only on explicit disposal; m_Language is cleared in both paths, after which
        /// GetString falls back to the default text.
        /// </summary>
        protected override bool Dispose(bool disposing)
        {
            if (disposing)
            {
                if (m_Language != null)
                {
                    m_Language.LanguageChanged -= new EventHandler(Language_LanguageChanged);
                }
            }
            m_Language = null;

            return base.Dispose(disposing);
        }
        #endregion

        #region Methoden

        /// <summary>
        /// A type that is already registered, including the built-in ones, keeps its translator and
        /// the call is ignored; the registry is static, so this affects every helper.
        /// </summary>
        public static void AddTranslator(Type type, TranslatorBase translator)
        {
            if (!m_TranslatorList.ContainsKey(type))
            {
                m_TranslatorList.Add(type, translator);
            }
        }

        /// <summary>
        /// Defaults and the exclusion list are captured only on the first call, while the
        /// LanguageChanged subscription is added on every call.
        /// </summary>
        public void Initialize(params MarshalByRefObject[] excluedctrls)
        {             
            //"Main-Translator" für alle Typen einsetzen
            foreach (KeyValuePair<Type, TranslatorBase> p in m_TranslatorList)
            {
                // Only registered translators get this call, and TranslatorBase's version does
                // nothing; the standard translator is not called.
                p.Value.SetGlobalDefault(this);
            }


            if (m_ExcludeControlList == null)
            {
                m_Name = m_Parent.GetType().Name;
                //Exclusivliste mit default füllen
                m_ExcludeControlList = new List<MarshalByRefObject>();
                if (excluedctrls != null)
                {
                    foreach (MarshalByRefObject obj in excluedctrls)
                    {
                        // Each excluded object must be a Component, otherwise the cast throws
                        // InvalidCastException.
                        Component c = (Component)obj;
                        m_ExcludeControlList.Add(c);
                    }
                }

                //erstmal standardwerte besorgen
                SaveControlDefault(m_Parent, true); //force sonst werden usercontrols nicht mehr bearbeitet               
            }

            m_Language.LanguageChanged += new EventHandler(Language_LanguageChanged);
        }

        /// <summary>
        /// Matches with List.Contains, which compares Components by reference; returns false before
        /// Initialize has built the list.
        /// </summary>
        public bool IsControlExcluded(MarshalByRefObject ctrl)
        {
            bool result = false;
            if (m_ExcludeControlList != null)
            {
                if (m_ExcludeControlList.Contains(ctrl))
                {
                    result = true;
                }
            }
            return result;
        }

        /// <summary>
        /// Translators call this again for each child, so every control gets its own translator
        /// choice and exclusion check; an excluded control is skipped with its whole subtree.
        /// </summary>
        public void SaveControlDefault(Control parent, bool force = false)
        {
            if (!IsControlExcluded(parent))
            {

                Type parenttype = parent.GetType();
                TranslatorBase t = m_StandardTranslator;
                if (m_TranslatorList.ContainsKey(parent.GetType()))
                {
                    t = m_TranslatorList[parenttype];
                }
                // Null only when StandardTranslator was set to null; unregistered types are then
                // skipped entirely.
                if (t != null)
                {
                    t.SetDefault(this, parent, force);
                }
            }
        }

        /// <summary>
        /// Mirrors SaveControlDefault for writing translated text, but reads m_ExcludeControlList
        /// directly, so Initialize must have run.
        /// </summary>
        public void UpdateControl(Control parent, bool force = false)
        {
            if (!m_ExcludeControlList.Contains(parent))
            {
                Type parenttype = parent.GetType();
                TranslatorBase t = m_StandardTranslator;
                if (m_TranslatorList.ContainsKey(parent.GetType()))
                {
                    t = m_TranslatorList[parenttype];
                }
                if (t != null)
                {
                    t.Update(this, parent, force);
                }
            }
        }

        /// <summary>
        /// Without a language, as after Dispose, only the %s placeholders in the default are
        /// filled; e.g. GetString("lblCount", "%s1 files", "3") gives "3 files" when the file has
        /// no entry.
        /// </summary>
        public string GetString(string name, string defvalue,params string[] filllist)
        {
            string text = defvalue;

            if (m_Language != null)
            {
                text = m_Language.GetString(m_Name, name, defvalue, filllist);
            }
            else
            {
                text = Language.FillString(defvalue, filllist);
            }
            return text;
        }

        /// <summary>
        /// Forces the root's children to be walked even when the root is a UserControl, then raises
        /// UpdateLanguage.
        /// </summary>
        public void Update()
        {
            if (m_ExcludeControlList != null)
            {
                UpdateControl(m_Parent, true);

                OnUpdateLanguage(new EventArgs());
            }
        }
        #endregion
        #region Eventhandlers

        private void Language_LanguageChanged(object sender, EventArgs e)
        {
            Update();
        }
        #endregion
        #region Eigenschaften

        /// <summary>
        /// The setter writes the static field, so it changes the fallback for all helpers,
        /// including ones already initialized.
        /// </summary>
        public TranslatorStandard StandardTranslator
        {
            get { return m_StandardTranslator; }
            set { m_StandardTranslator = value; }
        }

        /// <summary>
        /// Translators read tooltip text from it in SetDefault and write it back in Update; when it
        /// is null, tooltips are left untouched.
        /// </summary>
        public ToolTip Tooltip
        {
            get
            {
                return m_Tooltip;
            }
        }

        public Dictionary<string, string> DefaultCol
        {
            get { return m_DefaultCol; }
        }
                

        #endregion
    }
}
