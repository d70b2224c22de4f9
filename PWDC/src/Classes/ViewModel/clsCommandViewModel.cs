/*
 * Holds the caption, command and default/cancel flags for one dialog button.
 * clsMessageBoxViewModel creates one per button text. Caption and Command are fixed at
 * construction, while the two flags can be changed later and notify the binding through the base
 * class's OnPropertyChanged.
 */
using System.Windows.Input;
using PWUtil5;
namespace PWDC.Classes.ViewModel
{
    public class clsCommandViewModel : clsViewModelBase
    {
        private ICommand m_Command;
        private bool m_DefaultFlag;
        private bool m_CancelFlag;
        private string m_Caption = "";

        public clsCommandViewModel(string caption, ICommand cmd, bool defaultflag = false, bool cancelflag = false)
        {
            this.m_Caption = caption;
            this.m_Command = cmd;
            this.m_DefaultFlag = defaultflag;
            this.m_CancelFlag = cancelflag;
        }

        public string Caption
        {
            get
            {
                return m_Caption;
            }
        }

        public ICommand Command
        {
            get
            {
                return m_Command;
            }
        }

        public bool DefaultFlag
        {
            get
            {
                return m_DefaultFlag;
            }
            set
            {
                m_DefaultFlag = value;
                // Notifies even when the value is unchanged.
                this.OnPropertyChanged("DefaultFlag");
            }
        }

        public bool CancelFlag
        {
            get
            {
                return m_CancelFlag;
            }
            set
            {
                m_CancelFlag = value;
                // Also raised without an equality check, like DefaultFlag.
                this.OnPropertyChanged("CancelFlag");
            }
        }
    }
}
