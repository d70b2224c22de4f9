/*
 * Builds user messages from numeric ids. A translation in the language file's Errors section comes
 * first, then built-in English text, then a generic unknown-id text. ShowMessage fills that text
 * with fstr, formats it and shows it through the kernel.
 */
namespace PWTopologyScan.Classes
{
  public class modMessage
    {
    public modMessage()
    {
    }

    public const int MSG_UI_ALREADY_OPEN = 101;

    public static string GetMessage(PWUtil5.clsLanguage mlanuguage, int id)
    {
      string rtn = "";

      rtn = mlanuguage.GetString("Errors", id.ToString(), "");
      // An empty result means there is no translation, so id 101 falls back to its English text;
      // an unknown id such as 999 ends as "Unknown message id 999".
      if (rtn == "")
      {
        switch (id)
        {
          case modMessage.MSG_UI_ALREADY_OPEN:
            rtn = "The user interface is already open. Close window and open user interface here?";
            break;
        }
      }
      if (rtn == "")
      {
        rtn = "Unknown message id " + id.ToString();
      }
      return rtn;
    }

    public static PWID.Enumerations.QuaneVelEnumMessageReturn ShowMessage(PWUtil5.clsLanguage mlanguage, PWID.Interfaces.IQuaneVelUIKernel kernel, int id, PWID.Enumerations.QuaneVelEnumMessageTypes buttons, string fstr)
    {
      string title = "QuaneVel";
      string s = "";

      s = GetMessage(mlanguage, id);
      s = PWUtil5.clsStringUtil.FillString(s, fstr);
      s = PWUtil5.clsStringUtil.FormatString(s);
      return PWUtil5.AsyncActionHelper.ShowMessageBox(kernel, null, s, title, buttons);
    }
    }
}
