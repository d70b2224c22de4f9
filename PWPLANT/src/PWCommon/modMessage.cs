/*
 * Turns a numeric message id into display text and shows it in a message box through the UI
 * kernel. GetMessage first looks the id up in the language file's "Errors" section. If there is no
 * entry, it falls back to a built-in text for known ids, and then to an "Unknown message id" text.
 * ShowMessage runs that text through clsStringUtil.FillString with the caller's fstr and then
 * FormatString before displaying it.
 */
using PWID;
using PWID.Enumerations;
using PWID.Interfaces;
using PWUtil5;


namespace PWCommon
{
    public class modMessage
    {
        public const int MSG_REMOVE_NODE = 501;


        public modMessage()
        {
        }

        public static string GetMessage(clsLanguage mlanuguage, int id)
        {
            string sRet = "";

            // An empty result means the language file had no entry, which starts the fallbacks
            // below; for example, id 501 with no entry yields "Remove node <%s>?".
            sRet = mlanuguage.GetString("Errors", id.ToString(), "");
            if (sRet == "")
            {
                switch (id)
                {
                    case MSG_REMOVE_NODE:
                        sRet = "Remove node <%s>?";
                        break;
                }
            }
            if (sRet == "")
            {
                sRet = "Unknown message id " + id.ToString();
            }

            return sRet;
        }


        /// <summary>
        /// The title comes from the language file, with "QuaneVel" used when no entry is found.
        /// </summary>
        public static QuaneVelEnumMessageReturn ShowMessage(clsLanguage mlanguage, IQuaneVelUIKernel kernel, int id, QuaneVelEnumMessageTypes buttons, string fstr)
        {
            string title;
            string mess;

            // Nachricht holen
            title = mlanguage.GetString("frmMessage", "frmMessage", "QuaneVel");
            mess = GetMessage(mlanguage, id);
            mess = clsStringUtil.FillString(mess, fstr);
            mess = clsStringUtil.FormatString(mess);

            // Message box anzeigen
            return AsyncActionHelper.ShowMessageBox(kernel, null, mess, title, buttons);
        }

    } // end class modMessage

} // end namespace PWCommon
