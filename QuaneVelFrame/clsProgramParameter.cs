/*
 * Keeps the last parameter XML handed over and applies its menu bar and status bar switches to the
 * main form. BeginSetParameter stores and parses the text on the calling thread, then queues the
 * visibility changes on the form's thread with BeginInvoke. It completes the result there, after
 * the bars have been set.
 */
using System;
using System.Windows.Forms;
using System.Xml;
using PWID.Interfaces;
using PWUtil5;

namespace QuaneVelFrame
{
    /// <summary>
    /// The frame's program parameters as an XML document (QuaneVel/Parameters); ShowMenuBar and
    /// ShowStatusBar with 0 hide the menu bar and the status bar.
    /// </summary>
    internal class clsProgramParameter : IQuaneVelProgramParameter
    {
        private readonly frmMain m_Main;
        private string m_Parameter = "<?xml version=\"1.0\"?><QuaneVel><Parameters/></QuaneVel>";

        public clsProgramParameter(frmMain main) { m_Main = main; }

        public string Parameter => m_Parameter;

        public IAsyncResult BeginSetParameter(string invokeid, string parameter, AsyncCallback callback, object state)
        {
            AsyncResult<bool> ar = new AsyncResult<bool>(callback, state);
            // The text is stored before LoadXml. If parsing throws, Parameter already holds the
            // new text and no result is returned.
            m_Parameter = parameter;
            XmlDocument doc = new XmlDocument();
            doc.LoadXml(parameter);
            m_Main.BeginInvoke((MethodInvoker)delegate
            {
                // Any value other than "0" shows the bar, including a missing attribute, for which
                // GetAttribute gives "". Every matching element is applied, so the last one wins.
                foreach (XmlElement e in doc.GetElementsByTagName("ShowMenuBar")) m_Main.MainMenuStrip.Visible = e.GetAttribute("showMenuBar") != "0";
                foreach (XmlElement e in doc.GetElementsByTagName("ShowStatusBar")) m_Main.StatusBar.Visible = e.GetAttribute("showStatusBar") != "0";
                ar.SetAsCompleted(true, false);
            });
            return ar;
        }

        public bool EndSetParameter(IAsyncResult asyncResult) => AsyncResultFactory.EndActionBool(asyncResult);
    }
}
