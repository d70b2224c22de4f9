/*
 * Wraps one user-invokable operation as a bindable item: a name, an ampersand-free caption, an
 * optional bitmap and an optional delegate, exposed through an ICommand that runs the delegate.
 * The displayed caption is looked up on every read through the state machine's add-in language
 * object, keyed by the class name and the action's Name, with the stored caption passed along.
 * Within this class only EnabledFlag raises PropertyChanged, so bound views do not see changes to
 * CancelFlag or Image.
 */
#region

using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Input;
using PWDC.Classes.ViewModel;

#endregion

namespace PWDC.Classes.Actions {
    public class clsAction : INotifyPropertyChanged {
        #region Private Members

        private bool m_CancelFlag;
        private Bitmap m_Bitmap;
        private clsCommand m_Command;
        private string m_Caption = "";
        private bool m_EnabledFlag = true;
        private string m_Name = "";
        private bool m_DefaultFlag = true;
        private Action m_Action;

        protected readonly clsStateMachine StateMachine;

        #endregion

        #region Constructor

        public clsAction(clsStateMachine statemachine, string name, string caption, Bitmap bitmap = null,
            Action action = null) {
            StateMachine = statemachine;
            m_Name = name;
            // Every '&' is removed, so "&Open" is stored as "Open"; a null caption throws here.
            m_Caption = caption.Replace("&", "");
            m_Bitmap = bitmap;
            m_Action = action;

            // The command is created once and always calls Command_Action, so with a null delegate
            // executing the command does nothing.
            m_Command = new clsCommand(Command_Action);
        }
        #endregion

        #region Public Properties

        public bool CancelFlag {
            get { return m_CancelFlag; }
            set { m_CancelFlag = value; }
        }

        public string Caption {
            get { return StateMachine.Addin.MainLanguage.GetString("clsAction", Name, m_Caption); }
        }

        public ICommand Command {
            get { return m_Command; }
        }

        public bool DefaultFlag {
            get { return m_DefaultFlag; }
        }

        public bool EnabledFlag {
            get { return m_EnabledFlag; }
            set {
                // A notification is raised only on a real change, not when a binding writes back
                // the same value.
                if (m_EnabledFlag != value) {
                    m_EnabledFlag = value;
                    OnPropertyChanged("EnabledFlag");
                }
            }
        }

        public Bitmap Image {
            get { return m_Bitmap; }
            set { m_Bitmap = value; }
        }

        public string Name {
            get { return m_Name; }
        }

        #endregion

        #region Public Events

        public event PropertyChangedEventHandler PropertyChanged;

        #endregion

        #region Private Methods

        private void Command_Action() {
            if (m_Action != null) {
                m_Action();
            }
        }

        protected void OnPropertyChanged(string propertyName) {
            // The handler is copied first so a subscriber removed on another thread cannot cause a
            // null call between the check and the invocation.
            var hdl = PropertyChanged;
            if (hdl != null) {
                hdl(this, new PropertyChangedEventArgs(propertyName));
            }
        }

        #endregion
    }
}
