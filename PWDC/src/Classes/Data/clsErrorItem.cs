/*
 * Holds an error's short text and optional description, and combines them for display.
 */
namespace PWDC.Classes.Data {
    public class clsErrorItem {
        #region internal constructors

        internal clsErrorItem(string errortext, string errordesc) {
            m_ErrorText = errortext;
            m_ErrorDesc = errordesc;
        }

        #endregion

        #region private members

        private string m_ErrorText = "";
        private string m_ErrorDesc = "";
        #endregion

        #region public Properties

        public string ErrorText {
            get { return m_ErrorText; }
        }

        public string ErrorDesc {
            get { return m_ErrorDesc; }
        }

        #endregion

        #region public Properties

        /// <summary>
        /// The description is appended after a newline only when present: "Timeout" with "No
        /// answer" gives two lines, while an empty description leaves just "Timeout".
        /// </summary>
        public string DisplayText {
            get {
                string display = m_ErrorText;
                if (!string.IsNullOrEmpty(m_ErrorDesc)) {
                    display = display + "\n" + m_ErrorDesc;
                }
                return display;
            }
        }

        #endregion
    }
}
