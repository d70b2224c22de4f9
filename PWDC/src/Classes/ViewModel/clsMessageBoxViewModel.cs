/*
 * Dialog view model made of a message text and a read-only list of button view models. The
 * constructor pairs localized button captions from GetButtonStrings with the given commands by
 * index, and CreateCommands turns plain actions into those commands. Show and Hide switch Visible,
 * which the view binds to, and Hide also clears the stored message.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows.Input;
using PWUtil.Language.Classes;
using PWDC.Interfaces;
namespace PWDC.Classes.ViewModel
{

    public class clsMessageBoxViewModel : clsViewModelBase
    {
        private bool m_Visible;
        private ReadOnlyCollection<clsCommandViewModel> m_Commands;
        /// <summary>
        /// A null array gives an empty command array. Each action becomes a clsCommand, in the
        /// order given.
        /// </summary>
        public static ICommand[] CreateCommands(params Action[] actions)
        {
            List<ICommand> commands = new List<ICommand>();
            if (actions != null)
            {
                foreach (Action a in actions)
                {
                    commands.Add(new clsCommand(a));
                }
            }
            return commands.ToArray();
        }

        private string m_DialogMessage = "";
        /// <summary>
        /// There must be at least as many commands as captions, or commands[i] throws
        /// IndexOutOfRangeException. Extra commands are ignored. An index that matches no button
        /// sets no flag. With OkCancel and both indices 1, the Cancel button is both default and
        /// cancel.
        /// </summary>
        public clsMessageBoxViewModel(Language language, string message, enumDialogButtons buttons, int defaultbuttonindex, int cancelbuttonindex, params ICommand[] commands)
        {

            List<string> buttonstrings = GetButtonStrings(language, buttons);
            List<clsCommandViewModel> cl = new List<clsCommandViewModel>();
            m_DialogMessage = message;
            for (int i = 0; i < buttonstrings.Count; i++)
            {
                cl.Add(new clsCommandViewModel(buttonstrings[i], commands[i], defaultbuttonindex == i, cancelbuttonindex == i));
            }
            m_Commands = cl.AsReadOnly();

        }

        /// <summary>
        /// Both indices 0 make the first button the default and the cancel button at once.
        /// </summary>
        public clsMessageBoxViewModel(Language language, string message, enumDialogButtons buttons, params ICommand[] commands)
            : this(language, message, buttons, 0, 0, commands)
        {

        }

        /// <summary>
        /// Captions come from language.GetString under the "MessageBox" group, with one key per
        /// button. The order in which they are added is the index order that callers' commands must
        /// follow. Any other enumDialogButtons value throws InvalidOperationException.
        /// </summary>
        public static List<string> GetButtonStrings(Language language, enumDialogButtons buttons)
        {
            List<string> result = new List<string>();
            switch (buttons)
            {
                case enumDialogButtons.Ok:
                    result.Add(language.GetString("MessageBox", "btOk", "OK"));
                    break;
                case enumDialogButtons.OkCancel:
                    result.Add(language.GetString("MessageBox", "btOk", "OK"));
                    result.Add(language.GetString("MessageBox", "btCancel", "Cancel"));
                    break;
                case enumDialogButtons.YesNo:
                    result.Add(language.GetString("MessageBox", "btYes", "Yes"));
                    result.Add(language.GetString("MessageBox", "btNo", "No"));
                    break;
                case enumDialogButtons.YesNoCancel:
                    result.Add(language.GetString("MessageBox", "btYes", "Yes"));
                    result.Add(language.GetString("MessageBox", "btNo", "No"));
                    result.Add(language.GetString("MessageBox", "btCancel", "Cancel"));
                    break;
                case enumDialogButtons.RetryCancel:
                    result.Add(language.GetString("MessageBox", "btRetry", "Retry"));
                    result.Add(language.GetString("MessageBox", "btCancel", "Cancel"));
                    break;
                case enumDialogButtons.CancelRetryIgnore:
                    result.Add(language.GetString("MessageBox", "btCancel", "Cancel"));
                    result.Add(language.GetString("MessageBox", "btRetry", "Retry"));
                    result.Add(language.GetString("MessageBox", "btIgnore", "Ignore"));
                    break;
                default:
                    throw new InvalidOperationException("There are no default string translations for this button configuration.");
            }

            return result;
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

        public ReadOnlyCollection<clsCommandViewModel> Commands
        {
            get
            {
                return m_Commands;
            }
        }

        public bool Visible
        {
            get { return m_Visible; }
            private set
            {
                // Notifies only on an actual change, so calling Show twice raises one
                // notification.
                if (m_Visible != value)
                {
                    m_Visible = value;
                    OnPropertyChanged("Visible");
                }
            }
        }

        public void Show()
        {
            Visible = true;
        }

        public void Hide()
        {
            Visible = false;
            // The field is written directly, so no DialogMessage notification is raised and a
            // bound view keeps its current text.
            m_DialogMessage = string.Empty;
        }
    }
}
