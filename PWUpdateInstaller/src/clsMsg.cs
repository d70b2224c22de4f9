/*
 * Message-box helpers. ShowError formats an exception into text and passes it to ShowMessage,
 * which uses the application's product name as the caption when none is given.
 */
using System;
using System.Windows.Forms;

namespace PWUpdateInstaller
{
    class clsMsg
    {
        public static DialogResult ShowMessage(String text, MessageBoxButtons buttons = MessageBoxButtons.OK, MessageBoxIcon icon = MessageBoxIcon.Asterisk, 
            MessageBoxDefaultButton defbutton = MessageBoxDefaultButton.Button1, String caption="")
        {
            DialogResult result = DialogResult.Abort;

            // An empty caption means "use Application.ProductName".
            if (caption == "")
            {
                caption = Application.ProductName;
            }

            result = MessageBox.Show(text, caption, buttons, icon);
            
            return result;
        }

        public static DialogResult ShowError(String func, Exception exception, MessageBoxButtons buttons = MessageBoxButtons.OK, 
            MessageBoxIcon icon = MessageBoxIcon.Asterisk, MessageBoxDefaultButton defbutton = MessageBoxDefaultButton.Button1, String caption = "")
        {
            DialogResult result = DialogResult.Abort;
            String text;
            // Builds e.g. "Error executing function "Load"!\n\nFehler: <message>\nDetails: <inner
            // message>\nCallstack: <trace>"; the Details line appears only when an inner exception
            // exists.
            text = "Fehler: " + exception.Message;
            if (exception.InnerException != null)
            {
                text += "\nDetails: " + exception.InnerException.Message;
            }
            text += "\nCallstack: " + exception.StackTrace;
            result = ShowMessage("Error executing function \"" + func + "\"!\n\n" + text, buttons, icon, defbutton, caption);
            return result;
        }
    }
}
