/*
 * Holds the user's display settings for the add-in, read from the current user's registry under a
 * path supplied by the add-in's UI kernel, plus one flag read from the add-ins key. Every value is
 * read once in the constructor. The writable properties write back to the same registry value and
 * raise PropertyChanged only when the value changes. The read-only ones keep the constructor's
 * value for the object's lifetime.
 */
using Microsoft.Win32;
using PWDC.Classes.Data;
using PWDC.Classes.General;
using PWUtil5;
using System;

namespace PWDC.Classes
{
    /// <summary>
    /// Darstellungen
    /// </summary>
    public class clsConfiguration : ViewModel.clsViewModelBase
    {
        #region private variables
        /// <summary>
        /// Bool if device bei createtemplate auch gefragt wird
        /// </summary>
        private Boolean m_AlwaysShowDeviceSelect;

        /// <summary>
        /// Sprache
        /// </summary>
        private String m_Language = "";

        /// <summary>
        /// Anzeige Repräsentation
        /// </summary>
        private enumRepresentation m_Representation;

        /// <summary>
        /// show all errors
        /// </summary>
        private Boolean m_ShowAllErrors;

        /// <summary>
        /// show intermediate state
        /// </summary>
        private Boolean m_ShowIntermediateState = true;

        /// <summary>
        /// Bool if supports device exchange
        /// </summary>
        private Boolean m_ExchangeDeviceSupported = true;

        /// <summary>
        /// show last scan
        /// </summary>
        private Boolean m_ShowLastScan = true;

        /// <summary>
        /// Tree width before overlapped
        /// </summary>
        private int m_TreeWidth = -1;
        /// <summary>
        /// Per-user registry path; its Settings subkey holds every value this class reads and
        /// writes.
        /// </summary>
        private String m_RegPath = "";
        #endregion private variables

        #region constructor
        /// <summary>
        /// m_RegPath is read first because every read below and each setter build their key from
        /// it. Flags are stored as integers and read as true for any non-zero value.
        /// ShowIntermediateState and ShowLastScan default to 1, the other flags to 0, and TreeWidth
        /// to -1. ExchangeDeviceSupported is false only for the text NO in any letter case, so "no"
        /// gives false but "0" or a missing value give true.
        /// </summary>
        public clsConfiguration(clsPWAddin addin)
        {
            m_RegPath = addin.UIKernel.SystemInformation.CurrentUserRegistryPath;

            //Jetzige Darstellung wird aus der Registry gelesen
            m_Representation = (enumRepresentation)clsToolFunctions.ToInt(clsRegistry.GetRegValue(Registry.CurrentUser, m_RegPath + "\\Settings", "{5F25B385-9066-4CEA-869C-7ED38A22EF80}", "Representation", "0"), 0);
            // A stored number that is not a defined enumRepresentation member, such as 42, is
            // replaced by Dark.
            if (!Enum.IsDefined(typeof(enumRepresentation), m_Representation))
                m_Representation = enumRepresentation.Dark;

            //Show intermediate states
            m_ShowIntermediateState = ((clsToolFunctions.ToInt(clsRegistry.GetRegValue(Registry.CurrentUser, m_RegPath + "\\Settings", "{5F25B385-9066-4CEA-869C-7ED38A22EF80}", "ShowIntermediateState", "1"), 1) != 0));

            //Show last scan
            m_ShowLastScan = ((clsToolFunctions.ToInt(clsRegistry.GetRegValue(Registry.CurrentUser, m_RegPath + "\\Settings", "{5F25B385-9066-4CEA-869C-7ED38A22EF80}", "ShowLastScan", "1"), 1) != 0));

            //Tree width
            m_TreeWidth = clsToolFunctions.ToInt(clsRegistry.GetRegValue(Registry.CurrentUser, m_RegPath + "\\Settings", "{5F25B385-9066-4CEA-869C-7ED38A22EF80}", "TreeWidth", "-1"), -1);

            //Bool if device bei createtemplate auch gefragt wird
            m_AlwaysShowDeviceSelect = (clsToolFunctions.ToInt(clsRegistry.GetRegValue(Registry.CurrentUser, m_RegPath + "\\Settings", "{5F25B385-9066-4CEA-869C-7ED38A22EF80}", "AlwaysShowDeviceSelect", "0"), 0) != 0);

            //Sprache auslesen
            m_Language = (clsRegistry.GetRegValue(Registry.CurrentUser, m_RegPath + "\\Settings", "{5F25B385-9066-4CEA-869C-7ED38A22EF80}", "Language", "")).ToString();

            //show all errors wird aus der Registry gelesen, Default ist nicht anzeigen
            m_ShowAllErrors = ((clsToolFunctions.ToInt(clsRegistry.GetRegValue(Registry.CurrentUser, m_RegPath + "\\Settings", "{5F25B385-9066-4CEA-869C-7ED38A22EF80}", "ShowAllErrors", "0"), 0) != 0));

            //Exchange device supports
            m_ExchangeDeviceSupported = ((clsRegistry.GetRegValue(addin.UIKernel.SystemInformation.KeyAddins, "{5F25B385-9066-4CEA-869C-7ED38A22EF80}", "", "ExchangeDeviceSupported", "YES")).ToString().ToUpper() != "NO");
        }
        #endregion constructor


        #region public events
        /// <summary>
        /// Raised after PropertyChanged when Representation changes, for listeners that need no
        /// property name.
        /// </summary>
        public event EventHandler RepresentationChanged;
        #endregion public events

        #region properties

        /// <summary>
        /// Fixed at construction, so registry edits made later are not seen until a new instance is
        /// created.
        /// </summary>
        public Boolean AlwaysShowDeviceSelect {get { return m_AlwaysShowDeviceSelect; } }

        public Boolean ExchangeDeviceSupported { get { return m_ExchangeDeviceSupported; } }

        public String Language
        {
            get
            {
                return m_Language;
            }
            set
            {
                // Ordinal string comparison: assigning the same text writes nothing and raises no
                // event.
                if (m_Language != value)
                {
                    m_Language = value;
                    //In die registry schreiben
                    clsRegistry.SetRegValue(Registry.CurrentUser, m_RegPath + "\\Settings", "{5F25B385-9066-4CEA-869C-7ED38A22EF80}", "Language", value.ToString());

                    OnPropertyChanged("Language");
                }
            }
        }

        /// <summary>
        /// Anzeige Repräsentation
        /// </summary>
        public enumRepresentation Representation
        {
            get
            {
                return m_Representation;
            }
            set
            {
                // Stored as the enum's integer value, which the constructor parses back; the
                // registry write happens before both notifications.
                if (m_Representation != value)
                {
                    m_Representation = value;
                    //In die registry schreiben
                    clsRegistry.SetRegValue(Registry.CurrentUser, m_RegPath + "\\Settings", "{5F25B385-9066-4CEA-869C-7ED38A22EF80}", "Representation", ((int)value).ToString());

                    OnPropertyChanged("Representation");

                    if (RepresentationChanged != null)
                        RepresentationChanged(this, new EventArgs());
                }
            }
        }

        /// <summary>
        /// show all errors
        /// </summary>
        public Boolean ShowAllErrors { get { return m_ShowAllErrors; } }

        /// <summary>
        /// show intermediate states
        /// </summary>
        public bool ShowIntermediateState
        {
            get
            {
                return m_ShowIntermediateState;
            }
            set
            {
                // Written as "1" or "0", matching the non-zero test the constructor uses when
                // reading.
                if (m_ShowIntermediateState != value)
                {
                    m_ShowIntermediateState = value;
                    //In die registry schreiben
                    clsRegistry.SetRegValue(Registry.CurrentUser, m_RegPath + "\\Settings", "{5F25B385-9066-4CEA-869C-7ED38A22EF80}", "ShowIntermediateState", (value ? "1" : "0"));

                    OnPropertyChanged("ShowIntermediateState");
                }
            }
        }

        /// <summary>
        /// show last scan
        /// </summary>
        public bool ShowLastScan
        {
            get
            {
                return m_ShowLastScan;
            }
            set
            {
                if (m_ShowLastScan != value)
                {
                    m_ShowLastScan = value;
                    //In die registry schreiben
                    clsRegistry.SetRegValue(Registry.CurrentUser, m_RegPath + "\\Settings", "{5F25B385-9066-4CEA-869C-7ED38A22EF80}", "ShowLastScan", (value ? "1" : "0"));

                    OnPropertyChanged("ShowLastScan");
                }
            }
        }

        /// <summary>
        /// Tree width before overlapped
        /// </summary>
        public int TreeWidth
        {
            get
            {
                return m_TreeWidth;
            }
            set
            {
                // Any integer is stored, including -1, the value used when none was saved.
                if (m_TreeWidth != value)
                {
                    m_TreeWidth = value;

                    //In die registry schreiben
                    clsRegistry.SetRegValue(Registry.CurrentUser, m_RegPath + "\\Settings", "{5F25B385-9066-4CEA-869C-7ED38A22EF80}", "TreeWidth", value.ToString());

                    OnPropertyChanged("TreeWidth");
                }
            }
        }
        #endregion properties

    }
}
