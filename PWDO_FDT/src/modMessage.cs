/*
 * Turns an enumMessage value into user-facing text and can show it in a message box. Text is
 * looked up first in the language file's "Errors" section under the enum's name, then taken from
 * built-in German texts, and finally replaced by an "Unknown message id" line. The three-argument
 * GetMessage puts a caller string into that text, and ShowMessage adds a localized title and hands
 * everything to AsyncActionHelper.ShowMessageBox.
 */
using System.Windows;
using PWID;
using PWID.Enumerations;
using PWID.Interfaces;
using PWID.Structures;
using PWUtil5;
using PWUtil5.Resources;

namespace PWDO_FDT
{
    class modMessage
    {
        public modMessage()
        {
        }
        /// <summary>
        /// Never returns an empty string: a missing language entry falls through to the built-in
        /// switch, and an enum value with no case there ends as "Unknown message id &lt;name&gt;".
        /// </summary>
        public static string GetMessage(clsLanguage lanuguage, enumMessage msg)
        {
            // The key is the enum name, so enumMessage.NoConnection is read as key "NoConnection".
            // The empty default marks a missing entry so the fallback below runs.
            string message = lanuguage.GetString("Errors", msg.ToString(), "");
            if (message == "")
            {
                // These texts keep their %s placeholders as they are; only the overload taking
                // fillstr fills them. The default case leaves message empty.
                switch (msg)
                {
                    case enumMessage.InvalidProjectFile:
                        message = "Defekte oder nicht untertütze Projektdatei.";
                        break;
                    case enumMessage.CatalogueEntryNotFound:
                        message = "Der angeforderte DTM <%s1> konnte im Gerätekatalog nicht gefunden werden.";
                        break;
                    case enumMessage.DtmNotInstalled:
                        message = "Der DTM <%s> ist nicht mehr auf Ihrem System installiert. Bitte aktualisieren Sie den Gerätekatalog.";
                        break;
                    case enumMessage.DeleteDtmFailed:
                        message = "Das Löschen des DTMs ist fehlgeschlagen.\n\nFehler: %s";
                        break;
                    case enumMessage.MoveDtmFailed:
                        message = "Das Verschieben des DTMs ist fehlgeschlagen.\n\nFehler: %s";
                        break;
                    case enumMessage.UpdateTagNameFailed:
                        message = "Beim Aktualisieren des Tagnames ist ein Fehler aufgetreten.\n\nFehler: %s";
                        break;
                    case enumMessage.CancelScanDtms:
                        message = "Wollen Sie den Aufbau des Gerätekatalogs wirklich abbrechen? Durch den vorzeitigen Abbruch stehen Ihnen keine neuen Geräte zur Verfügung.";
                        break;
                    case enumMessage.CloseUIFailed:
                        message = "Beim Schließen des DTM-Fensters ist ein Fehler aufgetreten:\nFehler: %s\nWollen Sie das Fenster trotzdem schließen?";
                        break;
                    case enumMessage.NoConnection:
                        message = "Es besteht keine Verbindung zu %s. Soll die Verbindung aufgebaut werden?";
                        break;
                    case enumMessage.ScanRequestRejected:
                        message = "Die Bus-Teilnehmerliste kann nicht neu erzeugt werden, da der DTM die Aktion ablehnt.";
                        break;
                    default:
                        break;
                }
            }
            // Reached when neither the language file nor the switch gave any text.
            if (message == "")
            {
                message = "Unknown message id " + msg.ToString();
            }
            return message;
        }
        /// <summary>
        /// Filling runs before formatting, so text that comes in through fillstr also goes through
        /// FormatString.
        /// </summary>
        public static string GetMessage(clsLanguage language, enumMessage msg, string fillstr)
        {
            string message = GetMessage(language, msg);
            message = clsStringUtil.FillString(message, fillstr);
            message = clsStringUtil.FormatString(message);
            return message;
        }
        /// <summary>
        /// The buttons value sets which buttons the box offers, and the user's choice from the
        /// helper is returned unchanged.
        /// </summary>
        public static QuaneVelEnumMessageReturn ShowMessage(clsLanguage mlanguage, IQuaneVelUIKernel kernel, enumMessage msg, QuaneVelEnumMessageTypes buttons, string fstr)
        {
            string message;
            // The box title comes from the language file, with "QuaneVel" as the fallback.
            string title = mlanguage.GetString("frmMessage", "frmMessage", "QuaneVel");
            message = modMessage.GetMessage(mlanguage, msg, fstr);
            return AsyncActionHelper.ShowMessageBox(kernel, null, message, title, buttons);
        }
    }
}
