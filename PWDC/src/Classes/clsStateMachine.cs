using System;
#region using...
using System.Collections.Generic;
using System.Collections.ObjectModel;

using PWBaseAddin.BaseClasses;

using PWDC.Classes.General;
using PWDC.Interfaces;
using PWDC.Classes.CommandLine;
using PWDC.Classes.States;

using PWID.Interfaces;
#endregion

namespace PWDC.Classes
{
    /// <summary>
    /// State machine
    /// </summary>
    public class clsStateMachine : clsBaseClass
    {
        /// <summary>
        /// Guards m_StateStack and m_Stopped; the visible stack and m_CurrentState are changed
        /// outside this lock.
        /// </summary>
        private object m_LockObject = new object();

        private clsPWAddin m_Addin;
        private IDCUiWrapper m_MainUi;

        private ObservableCollection<clsState> m_StateStack;
        private ObservableCollection<clsState> m_VisibleStateStack;
        private clsConfiguration m_Configuration;
        private clsModel m_Model;
        private clsState m_CurrentState;

        /// <summary>
        /// Block counter: SetState and SetNextState do nothing while it is above zero. Each
        /// SetBlockState needs a matching ResetBlockState.
        /// </summary>
        private int m_Stopped = 0;


        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="addin">PWAddin object</param>
        /// <param name="parent">DeviceConfiguration user interface wrapper</param>
        /// <param name="standalonemode">Determines if PWDC runs in a standalone mode (not using the PACKstar model)</param>
        public clsStateMachine(clsPWAddin addin, IDCUiWrapper parent, bool standalonemode)
        {
            m_Configuration = new clsConfiguration(addin);

            m_MainUi = parent;
            m_Addin = addin;
            m_Model = new clsModel(this, standalonemode);

            m_Configuration.PropertyChanged += new System.ComponentModel.PropertyChangedEventHandler(Configuration_PropertyChanged);

            m_StateStack = new ObservableCollection<clsState>();
            m_VisibleStateStack = new ObservableCollection<clsState>();

            // The language is switched only in sandbox mode and only when one is configured.
            if ((m_Addin.SandboxMode == true) &&  // don't change global configuration
                (m_Configuration.Language != ""))  // and have language
            {
                m_Addin.MainLanguage.SetLanguage(m_Configuration.Language);
            }

            // Start is always pushed first, so the history always begins there.
            SetState(enumState.Start);

            // Favourites is added on top of Start when scans exist, or when the last scan should
            // be shown and an autosave template exists.
            if (m_Model.MyScanList.Count > 0 ||
                (m_Configuration.ShowLastScan && m_Model.AutoSaveTemplate != null))
            {
                SetState(enumState.Favorites);
            }

            // Started with /Dashboard, the wizard opens at the dashboard of the device.
            if (new clsCmdLine().GetCmdLineEntry("Dashboard") != null)
            {
                SetState(enumState.Dashboard);
            }
        }


        /// <summary>
        /// Releases all managed resources
        /// </summary>
        /// <param name="disposing"> Release managed resources, too</param>
        protected override bool Dispose(bool disposing)
        {
            if (disposing)
            {
                if (m_Model != null)
                {
                    m_Model.Dispose();
                }
            }

            // m_Model is cleared even when disposing is false, so Model returns null after any
            // Dispose call.
            m_Model = null;

            // Raises the block counter so no later SetState call can run on the disposed machine.
            SetBlockState();
            return base.Dispose(disposing);
        }


        /// <summary>
        /// Sets/Redefines the parameter type functions (call from within the function wizard or op mode from ifffset change)
        /// </summary>
        /// <param name="node">projectnode</param>
        public void SetFunctionList(IQuaneVelProjectNode node)
        {
            // Matches are collected under the lock, and the states are updated after the lock is
            // released, so state code can call back into the machine without holding it.
            List<clsState> statestocheck = new List<clsState>();

            lock (m_LockObject)
            {
                foreach (clsState state in m_StateStack)
                {
                    if (state.FunctionProjectNodeId == node.Id)
                    {
                        statestocheck.Add(state);
                    }
                }
            }

            foreach (clsState state in statestocheck)
            {
                state.SetProjectNodeFunctionList(node);
            }
        }


        /// <summary>
        /// Update the language
        /// </summary>
        public void SetLanguage()
        {
            lock (m_LockObject)
            {
                foreach (clsState state in m_StateStack)
                {
                    state.SetLanguage();
                }
            }

            if (m_CurrentState != null)
            {
                // A non-stack current state is not in m_StateStack, so it has to be updated on its
                // own.
                if (m_CurrentState.StackState == false)
                {
                    m_CurrentState.SetLanguage();
                }
            }
        }


        /// <summary>
        /// Blocking gluelogic
        /// </summary>
        public void ResetBlockState()
        {
            lock (m_LockObject)
            {
                m_Stopped--;
                // Clamped at zero so an extra Reset cannot leave a negative count that a later Set
                // would only cancel out.
                if (m_Stopped < 0)
                {
                    m_Stopped = 0;
                }
            }
        }


        /// <summary>
        /// Blocking gluelogic
        /// </summary>
        public void SetBlockState()
        {
            lock (m_LockObject)
            {
                m_Stopped++;
            }
        }


        /// <summary>
        /// Checks if state is in current stack
        /// </summary>
        /// <param name="state"></param>
        /// <returns></returns>
        public bool StateStackContains(enumState state)
        {
            bool res = false;
            lock (m_LockObject)
            {
                foreach (clsState statestacktate in m_StateStack)
                {
                    if (statestacktate.State == state)
                    {
                        res = true;
                        break;
                    }
                }
            }
            return res;
        }


        /// <summary>
        /// Returns the matching state from current stack
        /// </summary>
        /// <param name="state"></param>
        /// <returns></returns>
        public clsState GetStateStackItem(enumState state)
        {
            clsState res = null;
            lock (m_LockObject)
            {
                foreach (clsState statestacktate in m_StateStack)
                {
                    if (statestacktate.State == state)
                    {
                        res = statestacktate;
                        break;
                    }
                }
            }
            return res;
        }
        

        /// <summary>
        /// Set a new state
        /// </summary>
        /// <param name="newstate">new State, to jump to the next</param>
        public void SetState(enumState newstate)
        {
            // Only the listed states can be created by enum; any other value, e.g. DTMWindow or
            // Error, goes to the error state, since those have their own setters.
            clsState state = null;

            // for forward states
            switch (newstate)
            {
                case enumState.Dashboard:
                    state = new clsStateDashboard(this);
                    break;

                case enumState.Favorites:
                    state = new clsStateFavorites(this);
                    break;

                case enumState.EditFavorites:
                    state = new clsStateEditFavorites(this);
                    break;

                case enumState.ImportFavorites:
                    state = new clsStateImportFavorites(this);
                    break;

                case enumState.Settings:
                    state = new clsStateSettings(this);
                    break;

                case enumState.Start:
                    state = new clsStateStart(this);
                    break;

                case enumState.Search:
                    state = new clsStateSearch(newstate, this);
                    break;

                case enumState.SearchBridge:
                    state = new clsStateSearchBridge(newstate, this);
                    break;

                case enumState.SelectBridgeDevice:
                    state = new clsStateSelectBridgeDevice(newstate, this);
                    break;

                case enumState.SelectCommunication:
                    state = new clsStateSelectCommunication(this);
                    break;

                case enumState.DeviceParameter:
                    state = new clsStateDeviceParameter(this);
                    break;

                case enumState.CommunicationParameter:
                    state = new clsStateCommunicationParameter(this);
                    break;

                case enumState.SelectDevice:
                    state = new clsStateSelectDevice(this);
                    break;

                case enumState.SelectDtm:
                    state = new clsStateSelectDtm(this);
                    break;

                case enumState.RefreshDeviceCatalogue:
                    state = new clsStateRefreshDeviceCatalogue(this);
                    break;

                case enumState.PrepareDeviceExchange:
                    state = new clsStatePrepareDeviceExchange(this);
                    break;


                default:
                    SetStateError(false, "Unknown state: " + newstate.ToString());
                    break;
            }

            if (state != null)
            {
                // forcenew is true, so an equal state already in the stack is replaced together
                // with every state above it.
                this.SetState(state, true);
            }
        }


        /// <summary>
        /// Set a user window state (DTM window)
        /// </summary>
        public void SetStateUserWindow(IQuaneVelDescriptor source, IQuaneVelControl ctrl)
        {
            // remove old DTM windows
            this.RemoveState(enumState.DTMWindow, true);

            this.SetState(new clsStateDTMWindow(this, source, ctrl), true);
        }


        public void SetStateError(bool removeprevstate, string errortext, string errordesc = "")
        {
            // remove old DTM windows
            this.RemoveState(enumState.DTMWindow, true);

            // Only one error state exists at a time; later errors are added to it instead of
            // stacking more error states.
            clsStateError error = this.GetStateStackItem(enumState.Error) as clsStateError;
            if (error == null)
            {
                clsState prevstate = null;
                lock (m_LockObject)
                {
                    // With removeprevstate the top of the stack is dropped first, so the error
                    // replaces the state that failed.
                    if (removeprevstate == true && m_StateStack.Count > 0)
                    {
                        prevstate = m_StateStack[m_StateStack.Count - 1];
                    }
                }

                if (prevstate != null)
                {
                    this.RemoveState(prevstate, true);
                }

                this.SetState(new clsStateError(this, errortext, errordesc), true);
            }
            else
            {
                // adding error to state
                error.AddError(errortext, errordesc);
            }
        }


        /// <summary>
        /// Set a state for the new state machine
        /// </summary>
        /// <param name="state">new State</param>
        /// <param name="forcenew">Force a new entry if the state already exists in stack</param>
        public void SetState(clsState state, bool forcenew)
        {
            // While blocked, the request is dropped rather than queued.
            if (m_Stopped == 0)
            {
                if (m_Addin.UIKernel.GUIThreadInvoker.InvokeRequired == true)
                {
                    // thread protection
                    m_Addin.UIKernel.GUIThreadInvoker.BeginInvoke(new Action<clsState, bool>(SetState), new object[] { state, forcenew });
                    return;
                }

                try
                {
                    bool res = false;

                    if (m_CurrentState != null)
                    {
                        // ask for saving
                        res = m_CurrentState.LeaveState() == false;
                    }

                    if (res == false)
                    {
                        // changeable
                        if (state.StackState == true)
                        {
                            bool instack = false;
                            lock (m_LockObject)
                            {
                                // check if exists
                                foreach (clsState statestate in m_StateStack)
                                {
                                    if (statestate.Equals(state) == true)
                                    {
                                        instack = true;
                                        break;
                                    }
                                }
                            }

                            if (instack == true)
                            {
                                // get stack items to remove
                                List<clsState> statestoremove = new List<clsState>();
                                lock (m_LockObject)
                                {
                                    // Walks from the top down to the first equal state; everything
                                    // above it is removed, and the equal state itself only with
                                    // forcenew.
                                    for (int i = m_StateStack.Count - 1; i >= 0; i--)
                                    {
                                        clsState statestate = m_StateStack[i];

                                        if (statestate.Equals(state) == true)
                                        {
                                            // remove this level, too?
                                            if (forcenew)
                                            {
                                                // remove it
                                                statestoremove.Add(statestate);
                                            }
                                            // Without forcenew the existing equal state stays and
                                            // is not pushed again; it becomes current below.
                                            break;
                                        }

                                        statestoremove.Add(statestate);
                                    }
                                }

                                // remove them
                                foreach (clsState delstate in statestoremove)
                                {
                                    // No change event is raised per removal because the new
                                    // current state raises one at the end.
                                    this.RemoveState(delstate, true, false);
                                }
                            }

                            if (instack == false || forcenew == true)
                            {
                                lock (m_LockObject)
                                {
                                    m_StateStack.Add(state);
                                }

                                // Subscribed so that changes to IntermediateState rebuild the
                                // visible stack.
                                state.PropertyChanged += new System.ComponentModel.PropertyChangedEventHandler(State_PropertyChanged);

                                // add visible state
                                if (m_Configuration.ShowIntermediateState == true || state.IntermediateState == false)
                                {
                                    m_VisibleStateStack.Add(state);
                                }
                            }
                        }

                        // Non-stack states (e.g. dialogs) only become current and never enter the
                        // history.
                        m_CurrentState = state;

                        // StateChanged is raised only when initialisation succeeds; the state is
                        // current even if it fails.
                        if (state.InitializeState() == enumInitializeSuccess.Success)
                        {
                            // call upper layer
                            OnStateChanged(new EventArgs());
                        }
                    }
                }
                catch (Exception ex)
                {
                    // A failing state is reported through the error state. A failure of the error
                    // state itself is not reported again, to avoid endless recursion.
                    if (!(state is clsStateError))
                    {
                        m_CurrentState = null;
                        SetStateError(false, ex.Message, ex.ToString());
                    }
                }
            }
        }


        /// <summary>
        /// Go to next state (after save)
        /// </summary>
        public void SetNextState(clsState oldstate = null)
        {
            if (m_Stopped == 0)
            {
                if (oldstate != null)
                {
                    // loop and delete states until old state
                    List<clsState> statestoremove = new List<clsState>();
                    lock (m_LockObject)
                    {
                        for (int i = m_StateStack.Count - 1; i >= 0; i--)
                        {
                            clsState statestate = m_StateStack[i];

                            // Every state above oldstate is removed; oldstate stays. If oldstate
                            // is not in the stack at all, the whole stack is removed.
                            if (statestate.Equals(oldstate) == true)
                            {
                                break;
                            }

                            statestoremove.Add(statestate);
                        }
                    }

                    // remove them
                    foreach (clsState removestate in statestoremove)
                    {
                        this.RemoveState(removestate, true, false);
                    }
                }
                else
                {
                    // get last state
                    lock (m_LockObject)
                    {
                        if (m_StateStack.Count > 0)
                        {
                            // With no argument the top of the stack handles the step; if the stack
                            // is empty the machine restarts at Start.
                            oldstate = m_StateStack[m_StateStack.Count - 1];
                        }
                    }
                }

                if (oldstate != null)
                {
                    oldstate.HandleState();
                }
                else
                {
                    // go to start
                    this.SetState(enumState.Start);
                }
            }
        }


        /// <summary>
        /// Remove a state from history
        /// </summary>
        /// <param name="state">State to remove</param>
        /// <param name="blockchangestate">No state change event. Useful if new state is set afterwards.</param>
        /// <param name="shownewstateui">Show last stack window (if device doesn't want to restart on select and statemachine is not setting other state)</param>
        public void RemoveState(clsState state, bool blockchangestate = false, bool shownewstateui = true)
        {
            // Removal is by state kind, not by instance: the first entry of the same enumState is
            // removed, which may be another object.
            this.RemoveState(state.State, blockchangestate, shownewstateui);
        }


        /// <summary>
        /// Remove a state from history
        /// </summary>
        /// <param name="state">State to remove</param>
        /// <param name="blockchangestate">No state change event. Useful if new state is set afterwards.</param>
        /// <param name="shownewstateui">Show last stack window (if device doesn't want to restart on select and statemachine is not setting other state)</param>
        public void RemoveState(enumState state, bool blockchangestate = false, bool shownewstateui = true)
        {
            clsState removestate = null;

            lock (m_LockObject)
            {
                // remove identical states
                foreach (clsState statestate in m_StateStack)
                {
                    if (statestate.State == state)
                    {
                        // remove in visible stack, too
                        foreach (clsState stateitem in m_VisibleStateStack)
                        {
                            if (stateitem.State == state)
                            {
                                m_VisibleStateStack.Remove(stateitem);
                                break;
                            }
                        }

                        m_StateStack.Remove(statestate);
                        removestate = statestate;
                        break;
                    }
                }
            }

            {
                if (removestate != null)
                {
                    // When the current state is removed, the top visible state is shown again
                    // unless it restarts on select; in that case the caller must set the next
                    // state.
                    if (removestate == m_CurrentState)
                    {
                        // remove last state, too
                        m_CurrentState = null;

                        clsState laststate = null;

                        if (m_VisibleStateStack.Count > 0)
                        {
                            laststate = m_VisibleStateStack[m_VisibleStateStack.Count - 1];

                            if (laststate.RestartOnSelect == false)
                            {
                                // changed from device edit to state before
                                if (shownewstateui)
                                {
                                    MainUi.ShowStateUI(laststate, false);
                                    // Showing the earlier UI takes the place of the change event,
                                    // so none is raised.
                                    blockchangestate = true;
                                }
                            }
                        }
                    }
                    else if (m_CurrentState != null)
                    {
                        // A non-stack current state, such as a dialog, is dropped along with any
                        // removal from history.
                        if (m_CurrentState.StackState == false)
                        {
                            // remove statemachine state, too
                            m_CurrentState = null;
                        }
                    }

                    if (blockchangestate == false)
                    {
                        OnStateChanged(new EventArgs());
                    }
                }
            }
        }


        /// <summary>
        /// User interface
        /// </summary>
        public IDCUiWrapper MainUi
        {
            get { return m_MainUi; }
        }


        /// <summary>
        /// DC configuration
        /// </summary>
        public clsConfiguration Configuration
        {
            get { return m_Configuration; }
        }


        /// <summary>
        /// DC model behind the addin
        /// </summary>
        public clsModel Model
        {
            get { return m_Model; }
        }


        /// <summary>
        /// The stack history of states
        /// </summary>
        public ObservableCollection<clsState> StateStack
        {
            get { return m_StateStack; }
        }


        /// <summary>
        /// The visible stack history of states
        /// </summary>
        public ObservableCollection<clsState> VisibleStateStack
        {
            get { return m_VisibleStateStack; }
        }


        /// <summary>
        /// Reference to the AddIn
        /// </summary>
        public clsPWAddin Addin
        {
            get { return m_Addin; }
        }


        /// <summary>
        /// The current state
        /// </summary>
        public clsState CurrentState
        {
            get { return m_CurrentState; }
        }


        //----------------------------------------------------------------------
        // EVENTS
        //----------------------------------------------------------------------
        #region "Events"


        public event EventHandler StateChanged;

        /// <summary>
        /// call this function to handle events from the datalayer
        /// </summary>
        /// <param name="e">Arguments</param>
        protected void OnStateChanged(EventArgs e)
        {
            // Handlers run on the calling thread; SetState ensures this is the GUI thread.
            if (StateChanged != null)
            {
                StateChanged(this, e);
            }
        }


        /// <summary>
        /// Hook state events and redirect to visible stackable
        /// </summary>
        void State_PropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            if (e.PropertyName == "IntermediateState")
            {
                // quick and dirty
                m_VisibleStateStack.Clear();
                lock (m_LockObject)
                {
                    foreach (clsState state in m_StateStack)
                    {
                        if (m_Configuration.ShowIntermediateState == true || state.IntermediateState == false)
                        {
                            m_VisibleStateStack.Add(state);
                        }
                    }
                }
            }
        }


        /// <summary>
        /// Configuration changed
        /// </summary>
        private void Configuration_PropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            // quick and dirty
            m_VisibleStateStack.Clear();
            lock (m_LockObject)
            {
                foreach (clsState state in m_StateStack)
                {
                    if (m_Configuration.ShowIntermediateState == true || state.IntermediateState == false)
                    {
                        m_VisibleStateStack.Add(state);
                    }
                }
            }
        }


        #endregion
    }
}
