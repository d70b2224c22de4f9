/*
 * Exposes a parameterless Action as an ICommand. The command can run only when an action was
 * given, the command parameter is ignored, and CanExecuteChanged is never raised in this class.
 */
using System;
using System.Windows.Input;

namespace PWDC.Classes.ViewModel
{
    internal class clsCommand : ICommand
    {
        private Action m_Action;

        public clsCommand(Action action)
        {
            this.m_Action = action;
        }

        public bool CanExecute(object parameter)
        {
            bool result = false;
            if (m_Action != null)
                result = true;

            return result;
        }

        public event EventHandler CanExecuteChanged;

        public void Execute(object parameter)
        {
            m_Action.Invoke();
        }
    }
}
