/*
 * Main window view model that follows a clsStateMachine. The constructor takes the current state,
 * subscribes to the machine's StateChanged and to the model's ClipboardNodeChanged, and creates
 * the toolbar commands. Every state change passes through the SelectedState setter, which works
 * out the device, favorites and settings button states, the short-info visibility and the action
 * list, then notifies the dependent computed properties. The class also hosts the message box and
 * the waiting box, created on demand by ShowMessage and ShowWaiting, plus progress and
 * modal-activity flags for the view to bind to.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Input;
using PWDC.Classes.Actions;
using PWDC.Classes.States;
using PWDC.Interfaces;
using PWID.Enumerations;
using PWID.Interfaces;
using PWUtil5;

namespace PWDC.Classes.ViewModel
{
    public class clsMainUiViewModel : clsViewModelBase
    {
        //========================================
        // Members
        //----------------------------------------
        private List<clsAction> m_ActionList;
        
        private ICommand m_CommandCancelDeviceExchange;
        private ICommand m_CommandDevice;
        private ICommand m_CommandFavorites;
        private ICommand m_CommandHelp;
        private ICommand m_CommandSettings;

        /// <summary>
        /// Raises a change notification only when the value actually changes.
        /// </summary>
        private bool m_ControlInitializationActive;
        
        private enumButtonState m_DeviceButtonState = enumButtonState.Enabled;
        /// <summary>
        /// Set only by Model_ClipboardNodeChanged: it is true while the model holds a clipboard
        /// node. It feeds DeviceExchangeVisible.
        /// </summary>
        private bool m_DeviceExchangeActive;
     
        private enumButtonState m_FavoritesButtonState = enumButtonState.Enabled;

        private clsMessageBoxViewModel m_MessageBox;
        private bool m_ModalActionActive;

        /// <summary>
        /// A value of zero or below means no progress bar is shown (see ProgressVisible).
        /// </summary>
        private float m_Progress;

        private enumButtonState m_SettingButtonState = enumButtonState.Enabled;

        private clsState m_SelectedState;

        private Visibility m_ShortInfoVisible;
        private clsStateMachine m_StateMachine;

         private clsWaitingBoxViewModel m_WaitingBox;

        //========================================
        // Constructor
        //----------------------------------------
        public clsMainUiViewModel(clsStateMachine statemachine)
        {
            m_StateMachine = statemachine;

            // Must follow the assignment of m_StateMachine, because the setter reads
            // StateMachine.StateStack. Because m_SelectedState is still null here, the setter does
            // its full update unless CurrentState is null.
            SelectedState = statemachine.CurrentState;

            m_StateMachine.StateChanged += StateMachine_StateChanged;
            m_StateMachine.Model.ClipboardNodeChanged += Model_ClipboardNodeChanged;
            m_CommandDevice = new clsCommand(() => Device_Click());
            m_CommandHelp = new clsCommand(() => Help_Click());
            m_CommandSettings = new clsCommand(() => Settings_Click());
            m_CommandFavorites = new clsCommand(() => Favorites_Click());
            m_CommandCancelDeviceExchange = new clsCommand(() => CancelDeviceExchange_Click());
        }

        //========================================
        // Öffentliche Properties
        //----------------------------------------

        public List<clsAction> ActionList
        {
            get { return m_ActionList; }
            set
            {
                m_ActionList = value;
                OnPropertyChanged("ActionList");
            }
        }

        public Visibility CloseVisible
        {
            get
            {
                Visibility result = Visibility.Visible;
                // Visible only for an exclusive add-in. Nothing in this class raises a change
                // notification for it, so the view reads it once per binding.
                if (!m_StateMachine.Addin.ExclusiveAddin)
                {
                    result = Visibility.Collapsed;
                }
                return result;
            }
        }

        /// <summary>
        /// Kommando zum Abbrechen des Geräteaustauschs
        /// </summary>
        public ICommand CommandCancelDeviceExchange
        {
            get
            {
                return m_CommandCancelDeviceExchange;
            }
        }

        /// <summary>
        /// Kommando für die Geräteauswahl
        /// </summary>
        public ICommand CommandDevice
        {
            get
            {
                return m_CommandDevice;
            }
        }

        /// <summary>
        /// Kommando für die Favoriten
        /// </summary>
        public ICommand CommandFavorites
        {
            get
            {
                return m_CommandFavorites;
            }
        }

        /// <summary>
        /// Kommando für die Hilfe
        /// </summary>
        public ICommand CommandHelp
        {
            get
            {
                return m_CommandHelp;
            }
        }

        /// <summary>
        /// Kommando für die Settings
        /// </summary>
        public ICommand CommandSettings
        {
            get
            {
                return m_CommandSettings;
            }
        }

        public bool ControlInitializationActive
        {
            get
            {
                return m_ControlInitializationActive;
            }
            set
            {
                if (m_ControlInitializationActive != value)
                {
                    m_ControlInitializationActive = value;
                    OnPropertyChanged("ControlInitializationActive");
                }
            }
        }

        public enumButtonState DeviceButtonState
        {
            get
            {
                return m_DeviceButtonState;
            }
            set
            {
                m_DeviceButtonState = value; OnPropertyChanged("DeviceButtonState");
            }
        }

        public Visibility DeviceExchangeVisible
        {
            get
            {
                // Hidden during modal states even while an exchange is pending, which is why
                // SelectedState also notifies this property.
                if (!m_DeviceExchangeActive || IsModalState)
                    return Visibility.Collapsed;
                return Visibility.Visible;
            }
        }

        public enumButtonState FavoritesButtonState
        {
            get
            {
                return m_FavoritesButtonState;
            }
            set
            {
                m_FavoritesButtonState = value; this.OnPropertyChanged("FavoritesButtonState");
            }
        }

        public bool IsModalState
        {
            get
            {
                bool result = false;

                if (m_SelectedState != null && m_SelectedState.Modal)
                    result = true;

                return result;
            }
        }

        public clsMessageBoxViewModel MessageBox
        {
            get
            {
                return m_MessageBox;
            }
            set
            {
                m_MessageBox = value; OnPropertyChanged("MessageBox");
            }
        }

        public bool ModalActionActive
        {
            get
            {
                return m_ModalActionActive;
            }
            set
            {
                if (m_ModalActionActive != value)
                {
                    m_ModalActionActive = value;
                    OnPropertyChanged("ModalActionActive");
                }
            }
        }

        public float Progress
        {
            get { return m_Progress; }
            set
            {
                if (m_Progress != value)
                {
                    bool visiblechanging = false;
                    // Visibility can only flip when either the old or the new value is at or below
                    // zero. Going from 0 to 0.5 or from 0.7 to 0 also notifies ProgressVisible,
                    // while going from 0.5 to 0.7 does not.
                    if (m_Progress <= 0f || value <= 0f) visiblechanging = true;

                    m_Progress = value;
                    OnPropertyChanged("Progress");

                    if (visiblechanging)
                        OnPropertyChanged("ProgressVisible");
                }
            }
        }

        public Visibility ProgressVisible
        {
            get
            {
                Visibility result = Visibility.Collapsed;
                if (m_Progress > 0f) result = Visibility.Visible;
                return result;
            }
        }

        public clsState SelectedState
        {
            get
            {
                return m_SelectedState;
            }
            set
            {
                if (m_SelectedState != value)
                {
                    // Without a state stack there is nothing to return to, so the device button
                    // starts disabled. The default case below overrides this with Active.
                    enumButtonState deviceButtonState = StateMachine.StateStack.Count > 0 ? enumButtonState.Enabled : enumButtonState.Disabled;
                    enumButtonState favButtonState = enumButtonState.Enabled;
                    enumButtonState settingButtonState = enumButtonState.Enabled;
                    

                    m_SelectedState = value;
                    

                    if (value != null)
                    {

                        switch (value.State)
                        {
                            // A settings or favorites state keeps the device button at its
                            // stack-based value and marks its own button Active. Any other state,
                            // including ImportFavorites, marks the device button Active instead.
                            case enumState.Settings:
                                settingButtonState = enumButtonState.Active; 
                                break;
                            case enumState.Favorites:
                            case enumState.EditFavorites:
                                favButtonState = enumButtonState.Active;
                                break;
                            case enumState.ImportFavorites:
                            default:
                                deviceButtonState = enumButtonState.Active;
                                break;    
                        }

                        // These are assigned only for a non-null state, so setting null leaves the
                        // three button states as they were.
                        DeviceButtonState = deviceButtonState;
                        FavoritesButtonState = favButtonState;
                        SettingButtonState = settingButtonState;

                        ShortInfoVisible = !string.IsNullOrEmpty(value.ShortInfoText) ? Visibility.Visible : Visibility.Collapsed;
                    }
                    else
                    {
                        ShortInfoVisible = Visibility.Collapsed;
                    } 

                    // The action list is taken from the new state, or cleared when there is none.
                    if (m_SelectedState == null) 
                        ActionList = null;
                    else ActionList = m_SelectedState.ActionList;
                    
                    OnPropertyChanged("SelectedState"); 
                    // IsModalState and DeviceExchangeVisible are computed from m_SelectedState, so
                    // the view only re-reads them when these notifications are raised.
                    OnPropertyChanged("IsModalState");
                    OnPropertyChanged("DeviceExchangeVisible");

                }
            }
        }

        public enumButtonState SettingButtonState
        {
            get
            {
                return m_SettingButtonState;
            }
            set
            {
                m_SettingButtonState = value;OnPropertyChanged("SettingButtonState");
            }
        }

        public Visibility ShortInfoVisible
        {
            get
            {
                return m_ShortInfoVisible;
            }
            set
            {
                m_ShortInfoVisible = value; OnPropertyChanged("ShortInfoVisible");
            }
        }

        public clsStateMachine StateMachine
        {
            get
            {
                return m_StateMachine;
            }
        }

        public clsWaitingBoxViewModel WaitingBox
        {
            get
            {
                return m_WaitingBox;
            }
            set
            {
                m_WaitingBox = value; OnPropertyChanged("WaitingBox");
            }
        }

        //========================================
        // Öffentliche Methoden
        //----------------------------------------
        public void SetLanguage()
        {
        }

        /// <summary>
        /// Builds one click action per dialog button, in the same order as
        /// clsMessageBoxViewModel.GetButtonStrings, because the two are paired by index. Each
        /// action hides the box and then runs the matching callback from cbactionlist, if one was
        /// supplied: Ok and Yes use index 0, No uses 1, and Cancel uses 1 for OkCancel or 2 for
        /// YesNoCancel. The default and cancel indices pick the flagged buttons. For OkCancel, both
        /// flags go to Cancel. For YesNoCancel, No is the default and Cancel is the cancel button.
        /// </summary>
        public void ShowMessage(string msg, enumMsgBoxButtons buttons, params Action[] cbactionlist)
        {
            List<Action> actionlist = new List<Action>();
            enumDialogButtons dialogButtons = enumDialogButtons.Ok;

            int defaultIndex = 0;
            int cancelIndex = 0;

            switch (buttons)
            {
                case enumMsgBoxButtons.OkCancel:
                    defaultIndex = 1;
                    cancelIndex = 1; dialogButtons = enumDialogButtons.OkCancel;

                    break;
                case enumMsgBoxButtons.YesNo:
                    defaultIndex = 1;
                    cancelIndex = 1; dialogButtons = enumDialogButtons.YesNo;
                    break;

                case enumMsgBoxButtons.YesNoCancel:
                    defaultIndex = 1;
                    cancelIndex = 2; dialogButtons = enumDialogButtons.YesNoCancel;
                    break;
            }

            // The first button's action is added first so that its index is 0.
            if (buttons == enumMsgBoxButtons.Ok || buttons == enumMsgBoxButtons.OkCancel)
            {

                Action a = () =>
                {
                    // The MessageBox property is read at click time, so the box hidden is
                    // whichever one is current then. Because the callback runs after Hide, a
                    // callback may open a new message.
                    if (MessageBox != null)
                    {
                        MessageBox.Hide();
                        if (cbactionlist != null && cbactionlist.Length > 0)
                            cbactionlist[0].Invoke();
                    }
                };
                
                actionlist.Add(a);
                
            };

            if (buttons == enumMsgBoxButtons.YesNo || buttons == enumMsgBoxButtons.YesNoCancel)
            {
                Action yes = () =>
                {
                    if (MessageBox != null)
                    {
                        MessageBox.Hide();
                        if (cbactionlist != null && cbactionlist.Length > 0)
                            cbactionlist[0].Invoke();
                    }
                };

                Action no = () =>
                {
                    if (MessageBox != null)
                    {
                        MessageBox.Hide();
                        if(cbactionlist!=null&&cbactionlist.Length>1)
                            cbactionlist[1].Invoke();
                        
                    }
                };

                actionlist.Add(yes);
                actionlist.Add(no);
            };

            // The cancel action is appended last, which matches Cancel being the final caption for
            // both OkCancel and YesNoCancel.
            if (buttons == enumMsgBoxButtons.YesNoCancel || buttons == enumMsgBoxButtons.OkCancel)
            {
                Action c = () =>
                {
                    if (MessageBox != null)
                    {
                        MessageBox.Hide();
                        int ci = buttons == enumMsgBoxButtons.YesNoCancel ? 2 : 1;
                        if(cbactionlist!=null&&cbactionlist.Length>ci)
                            cbactionlist[ci].Invoke();
                    }
                };
                actionlist.Add(c);
            };


            // Replaces any earlier box, which raises the MessageBox change notification, and takes
            // the button captions from the add-in's main language. Show then makes it visible.
            this.MessageBox = new clsMessageBoxViewModel(StateMachine.Addin.MainLanguage, msg, dialogButtons, defaultIndex, cancelIndex, clsMessageBoxViewModel.CreateCommands(actionlist.ToArray()));
            this.MessageBox.Show();
        }
        public void ShowWaiting(string title)
        {
            // Each call creates a new waiting box; nothing here hides the previous one.
            this.WaitingBox = new clsWaitingBoxViewModel(title);
            this.WaitingBox.Show();
        }
        


        private void StateMachine_StateChanged(object sender, EventArgs e)
        {
            // Keeps SelectedState in step with the machine. The setter ignores a state that is
            // already selected.
            SelectedState = m_StateMachine.CurrentState;
        }

    
        //========================================
        // Private Methoden
        //----------------------------------------
        private void Model_ClipboardNodeChanged(object sender, EventArgs e)
        {
            m_DeviceExchangeActive = m_StateMachine.Model.ClipboardNode != null; //nicht abfragen ob wir uns im FavoritesImport befinden weil ms.Classes.Model bei onrestore eine abweicheuches
            // DeviceExchangeVisible is computed, so it must be notified by hand when its input
            // changes.
            this.OnPropertyChanged("DeviceExchangeVisible");
        }

        private void CancelDeviceExchange_Click()
        {
            // Clearing the node is how the exchange is cancelled. The visibility only updates when
            // Model_ClipboardNodeChanged runs.
            m_StateMachine.Model.ClipboardNode = null;
        }

        private void Device_Click()
        {
            // Shows the state on top of the stack, which is the last list element. With an empty
            // stack the click does nothing.
            if (m_StateMachine.StateStack.Count > 0)
                m_StateMachine.MainUi.ShowStateUI(m_StateMachine.StateStack[m_StateMachine.StateStack.Count - 1],false);
        }

        private void Help_Click()
        {
            // The flag stays true while the help window is open, because EndShowModalWindow waits
            // for the asynchronous call to finish. The empty catch swallows every exception, and
            // the finally block always clears the flag.
            ModalActionActive = true;
            try
            {
                IAsyncResult result = m_StateMachine.Addin.UIKernel.BeginShowModalWindow(
            clsGuid.GetGuid(false), 
            (IQuaneVelDescriptor)m_StateMachine.Addin.UIKernel, 
            QuaneVelEnumUserinterfaceType.ShowHelp, 
            "",
            null, null, null);

                if (result != null)
                {
                    m_StateMachine.Addin.UIKernel.EndShowModalWindow(result);
                }
            }
            catch
            {
            }
            finally
            {
                ModalActionActive = false;
            }
        }

        private void Settings_Click()
        {
            // Only an Enabled button acts. When it is Active, the Settings state is already
            // selected and the click is ignored.
            if (SettingButtonState == enumButtonState.Enabled)
                m_StateMachine.SetState(enumState.Settings);
        }


        private void Favorites_Click()
        {
            // As with settings, a click while Favorites or EditFavorites is active (button Active)
            // does nothing.
            if (FavoritesButtonState == enumButtonState.Enabled)
                m_StateMachine.SetState(enumState.Favorites);
        }
    }
}
