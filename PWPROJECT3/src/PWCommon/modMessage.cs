using PWUtil5;
using PWID.Enumerations;
using PWID.Interfaces;

namespace PWCommon
{
    /// <summary>
    /// Steuerung MessageBox
    /// </summary>
    public class modMessage
    {
	    /// <summary>
	    /// Also used as keys into the "Errors" language section.
	    /// </summary>
	    public const int MSG_REMOVE_NODE = 501;
		public const int MSG_DELETE_NOT_POSSIBLE_CONNECT = 502;

        /// <summary>
        /// Liefert eine Message aus der Ressource
        /// </summary>
        /// <param name="mlanuguage">Sprache</param>
        /// <param name="id">Nummer zur Jeweiligen Message</param>
        /// <returns>Message</returns>
        public static string GetMessage(clsLanguage mlanuguage, int id)
        {
            string result = "";
	        // The resource lookup wins; the built-in English text is only used when the resource
	        // returns an empty string.
	        result = mlanuguage.GetString("Errors", id.ToString(), "");

	        if (result == "") // control string
	        {
		        switch (id)
		        {
		        case  (MSG_REMOVE_NODE): // "Remove node <%s>?":
			        result = "Remove node <%s>?";
			        break;
		        case  (MSG_DELETE_NOT_POSSIBLE_CONNECT):
			        result = "It is not possible to remove devices from project, while a connection with device is open.";
			        break;
		        }
	        }

	        // Ids without a resource entry or a built-in text still give a readable message, e.g.
	        // 999 gives "Unknown message id 999".
	        if (result == "")
	        {
		        result = "Unknown message id " + id.ToString();
	        }
            return (result);
        }

        /// <summary>
        /// Steuerung der MessageBox
        /// </summary>
        /// <param name="mlanguage">Sprache</param>
        /// <param name="kernel">QuaneVel Userinterface</param>
        /// <param name="id">Message Identifikation</param>
        /// <param name="buttons">Buttons in der MessageBox</param>
        /// <param name="fstr">Füllung für Message</param>
        /// <returns>Gedrückter Button</returns>
        public static QuaneVelEnumMessageReturn ShowMessage(clsLanguage mlanguage, IQuaneVelUIKernel kernel, int id, QuaneVelEnumMessageTypes buttons, string fstr)
        {
            string sCaption;
            string sMsg;

            sCaption = mlanguage.GetString("frmMessage", "frmMessage", "QuaneVel");

            sMsg = modMessage.GetMessage(mlanguage, id);
            // The message is filled with fstr before formatting, so placeholders such as <%s> in
            // 501 are replaced first.
            sMsg = clsStringUtil.FillString(sMsg, fstr);
            sMsg = clsStringUtil.FormatString(sMsg);

            return AsyncActionHelper.ShowMessageBox(kernel, null, sMsg, sCaption, buttons);
        }
    }
}
