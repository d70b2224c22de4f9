#region using...
using System.Drawing;
using System.Windows.Input;
using PWDC.Classes.ViewModel;
using PWDC.Classes.States;
#endregion


namespace PWDC.Classes.Functions
{
    /// <summary>
    /// Base class of all functions
    /// </summary>
    public abstract class clsFunction
    {
        private Bitmap m_Bitmap;
        private clsCommand m_Command;
        private clsFunction m_PrevFunc;

        protected readonly clsStateMachine StateMachine;
        protected readonly clsPWAddin Addin;
        protected readonly clsState State;

        /// <summary>
        /// Function type
        /// </summary>
        public readonly enumFunctionType FunctionType;


        private string m_Caption = "";
        private bool m_AutoResetFunction;


        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="state">Calling state</param>
        /// <param name="statemachine">The addin statemachine</param>
        /// <param name="functiontype">function type</param>
        /// <param name="caption">Caption</param>
        /// <param name="bitmap">Bitmap</param>
        public clsFunction(clsState state, clsStateMachine statemachine, enumFunctionType functiontype, string caption, Bitmap bitmap = null)
        {
            State = state;
            StateMachine = statemachine;
            Addin = statemachine.Addin;

            FunctionType = functiontype;

            // Ampersands would act as access-key markers on buttons, so they are stripped from the
            // caption, e.g. "&Upload" becomes "Upload".
            m_Caption = caption.Replace("&", ""); // for possible button underlines

            m_Bitmap = bitmap;

            // The command is bound once here; every button click runs Command_Action.
            m_Command = new clsCommand(Command_Action);
        }


        // ---------------------------------------------
        //              public member...
        // ---------------------------------------------
        #region public members...
        /// <summary>
        /// The command associated with the button
        /// </summary>
        public ICommand Command
        {
            get { return m_Command; }
        }

        /// <summary>
        /// The image associated with the button
        /// </summary>
        public Bitmap Image
        {
            get { return m_Bitmap; }
            set { m_Bitmap = value; }
        }


        /// <summary>
        /// The caption to show on button
        /// </summary>
        public virtual string Caption
        {
            get { return m_Caption; }
        }

        /// <summary>
        /// Set to true if the function is only a one shot function
        /// </summary>
        public bool AutoResetFunction
        {
            get { return m_AutoResetFunction; }
            // The comparison against true adds nothing; the value is stored as given.
            protected set { m_AutoResetFunction = (value == true); }
        }

        #endregion


        // ---------------------------------------------
        //              protected members...
        // ---------------------------------------------
        #region protected members...

        protected clsFunction PrevFunction
        {
            get { return m_PrevFunc; }
        }

        #endregion


        // ---------------------------------------------
        //              private members...
        // ---------------------------------------------
        #region internal members...

        private void Command_Action()
        {
            // store previous function
            m_PrevFunc = State.SelectedFunction;

            // set function
            State.SelectedFunction = this;

            // The previous selection is put back either when DoFunction refuses to continue or
            // when the function is one-shot, so a one-shot function never stays selected even
            // after it succeeds.
            if ((DoFunction() == false) || m_AutoResetFunction)
            {
                // abort function
                State.SelectedFunction = m_PrevFunc;
            }
        }


        /// <summary>
        /// Do the function
        /// </summary>
        /// <returns>true = continue with function, false = continue with previous function</returns>
        protected abstract bool DoFunction();

        #endregion

    }
}
