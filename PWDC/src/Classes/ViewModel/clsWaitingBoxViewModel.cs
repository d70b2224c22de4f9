/*
 * Waiting overlay with a message text and a Visible flag. The message is set once in the
 * constructor, which rejects null, and Show and Hide switch visibility.
 */
using System;
namespace PWDC.Classes.ViewModel
{
    public class clsWaitingBoxViewModel : clsViewModelBase
    {
        private bool m_Visible;
        private string m_DialogMessage = "";

        public clsWaitingBoxViewModel(string message)
        {
            if (message == null) throw new ArgumentNullException("message");
            DialogMessage = message;
        }
        public bool Visible
        {
            get { return m_Visible; }
            private set
            {
                // Unlike the message box, this notifies on every assignment, even when the value
                // is unchanged.
                m_Visible = value;
                OnPropertyChanged("Visible");
            }
        }

        public string DialogMessage
        {
            get
            {
                return m_DialogMessage;
            }
            private set
            {
                m_DialogMessage = value;
                OnPropertyChanged("DialogMessage");
            }
        }

        public void Show()
        {
            Visible = true;

        }

        public void Hide()
        {
            // Writes the field directly, so no DialogMessage notification is raised before the box
            // is hidden.
            m_DialogMessage = string.Empty;
            Visible = false;
        }
    }
}
