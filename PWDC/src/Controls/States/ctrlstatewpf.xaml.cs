/*
 * Base class for the WPF controls that each present one state of the state machine. Initialize
 * must be called after construction. It stores the state machine, its model, its addin and the
 * given state. It then makes the state the data context, runs the OnInitialized hook and applies
 * the addin's main language, in that order. Derived controls override the virtual hooks and report
 * completion by calling OnStateDone, which raises StateDone.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using PWDC.Classes;
using PWDC.Classes.States;
using System.Windows.Threading;
using PWUtil5;

namespace PWDC.Controls.States
{
    public class ctrlStateWpf : ctrlBaseWpf
    {
        public event EventHandler StateDone;

        private clsStateMachine m_StateMachine;
        private clsModel m_Model;
        private clsState m_State;
        private clsPWAddin m_Addin;

        public ctrlStateWpf(): base()
        {
        }

        public void Initialize(clsStateMachine statemachine, clsState state)
        {
            m_StateMachine = statemachine;
            m_Model = statemachine.Model;
            m_State = state;
            m_Addin = statemachine.Addin;

            SetDataContext();
            OnInitialized();
            SetLanguage(m_Addin.MainLanguage);
        }

        protected virtual void SetDataContext()
        {
            this.DataContext = m_State;
        }


        protected virtual void OnInitialized()
        {
        }

        public virtual void ReactivateUI()
        {
        }

        /// <summary>
        /// Returning false vetoes replacing this control: ctrlMainUI.ShowStateUI then keeps it
        /// hosted and calls ReactivateUI on it instead.
        /// </summary>
        public virtual  bool Terminate()
        {
            return true;
        }

        protected void OnStateDone(EventArgs e)
        {
            EventHandler handler = StateDone;
            if (handler != null)
                handler(this, e);
        }

 
        
        #region properties

        public clsModel Model
        {
            get { return m_Model; }
        }

        public clsStateMachine StateMachine
        {
            get { return m_StateMachine; }
        }
       
        public clsState State
        {
            get { return m_State; }
        }

        public clsPWAddin Addin
        {
            get
            {
                return m_Addin;
            }
        }


        #endregion
    }
}
