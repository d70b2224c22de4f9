/*
 * Looks up localized texts and shows message boxes for the add-in, and also holds a value class
 * that describes a message box. ShowMessage gets its text through GetString and then displays it
 * through the add-in's UI kernel. clsMsgBoxData carries the title, text, button set and the answer
 * that was chosen.
 */
using System.Text;

using PWBaseAddin.BaseClasses;
using PWBaseAddin.TopologyScan;
using PWID.Interfaces;
using PWID.Enumerations;
using PWUtil5;

namespace PWBaseAddin.TopologyScan.Classes
{
    class clsHelper
    {
        /// <summary>
        /// The add-in supplies the text only when it implements IAddinTopologyExtension; otherwise
        /// the enum member's name is returned instead.
        /// </summary>
        public static string GetString(clsPWBaseAddin addin, PWBaseAddin.TopologyScan.Interfaces.enumLanguageId langid)
        {
            TopologyScan.Interfaces.IAddinTopologyExtension topoext = addin as TopologyScan.Interfaces.IAddinTopologyExtension;
            if (topoext != null)
            {
                return topoext.GetString(langid);
            }

            return langid.ToString();
        }

        /// <summary>
        /// The looked-up text is first filled with fstr, then formatted, and shown under a fixed
        /// title. The button result of the box is returned.
        /// </summary>
        public static PWID.Enumerations.QuaneVelEnumMessageReturn ShowMessage(clsPWBaseAddin addin, PWBaseAddin.TopologyScan.Interfaces.enumLanguageId langid, PWID.Enumerations.QuaneVelEnumMessageTypes buttons, string fstr)
        {
            string ltitle = "QuaneVel";
            string message;

            message = GetString(addin, langid);
            message = clsStringUtil.FillString(message, fstr);
            message = clsStringUtil.FormatString(message);

            return AsyncActionHelper.ShowMessageBox(addin.UIKernel, null, message, ltitle, buttons);
        }
    }

    public class clsMsgBoxData : clsPWBaseClass
    {
        string m_Message = "";
        string m_Title = "";
        /// <summary>
        /// Stays Ok until an answer is stored through the MessageReturn setter.
        /// </summary>
        QuaneVelEnumMessageReturn m_MessageReturn = QuaneVelEnumMessageReturn.Ok;
        QuaneVelEnumMessageTypes m_Typ = QuaneVelEnumMessageTypes.Ok;

        public clsMsgBoxData(string message, QuaneVelEnumMessageReturn messagereturn, string title, QuaneVelEnumMessageTypes typ)
            : base()
        {
            m_Message = message;
            m_MessageReturn = messagereturn;
            m_Title = title;
            m_Typ = typ;
        }

        public string Message
        {
            get
            {
                return m_Message;
            }
        }

        public PWID.Enumerations.QuaneVelEnumMessageReturn MessageReturn
        {
            get
            {
                return m_MessageReturn;
            }
            set
            {
                m_MessageReturn = value;
            }
        }

        public string Title
        {
            get
            {
                return m_Title;
            }
        }

        public PWID.Enumerations.QuaneVelEnumMessageTypes Typ
        {
            get
            {
                return m_Typ;
            }
        }

        /// <summary>
        /// Two boxes count as equal when title, button type and text match; the stored answer is
        /// not compared, and a null argument gives false.
        /// </summary>
        public bool Compare(clsMsgBoxData comp)
        {
            bool ret = false;

            if (comp != null)
            {
                ret = (m_Title == comp.Title) && (m_Typ == comp.Typ) && (m_Message == comp.Message);
            }

            return ret;
        }

    }

}
