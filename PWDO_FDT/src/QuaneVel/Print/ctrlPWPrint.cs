using System;
using System.Drawing;
using System.Drawing.Printing;
using System.Windows.Forms;
using PWID.Enumerations;
using PWID.Interfaces;
using PWUtil5;

namespace QuaneVel.Print
{
    /// <summary>
    /// Print window of a project node: shows the node's print stream (BeginGetPrintStream with the
    /// given type and typinfo) and prints it.
    /// </summary>
    public class ctrlPWPrint : ctrlPWBase
    {
        private IQuaneVelProjectNode m_Node;
        private readonly QuaneVelEnumUserinterfaceType m_Type;
        private string m_TypInfo;
        private readonly TextBox m_Text = new TextBox();
        private readonly Button m_Print = new Button();

        /// <summary>The window the frame creates for the node's PWID_UI_PRINTING: node and typinfo come with the initialisation.</summary>
        public ctrlPWPrint() : this(null, QuaneVelEnumUserinterfaceType.PWID_UI_PRINTING, null) { }

        public ctrlPWPrint(IQuaneVelProjectNode node, QuaneVelEnumUserinterfaceType type, string typinfo)
        {
            m_Node = node;
            m_Type = type;
            m_TypInfo = typinfo;
            m_Text.Multiline = true;
            m_Text.ReadOnly = true;
            m_Text.ScrollBars = ScrollBars.Both;
            m_Text.Dock = DockStyle.Fill;
            m_Print.Text = "Print";
            m_Print.Dock = DockStyle.Bottom;
            m_Print.Click += (s, e) => PrintText();
            Controls.Add(m_Text);
            Controls.Add(m_Print);
        }

        protected override bool OnInitialized()
        {
            if (m_Node == null) { m_Node = (IQuaneVelProjectNode)Source; m_TypInfo = UiTypInfo; }
            // typinfo "<UI type as int>|<typinfo>" (a print the DTM starts: "0|REPORTID=<id>") names the print stream's own type and typinfo
            string[] p = m_TypInfo.Split(new[] { '|' }, 2);
            QuaneVelEnumUserinterfaceType type = p.Length == 2 ? (QuaneVelEnumUserinterfaceType)int.Parse(p[0]) : m_Type;
            m_Text.Text = m_Node.EndGetPrintStream(m_Node.BeginGetPrintStream(clsGuid.GetGuid(false), type, p[p.Length - 1], null, null));
            return true;
        }

        private void PrintText()
        {
            using (var doc = new PrintDocument())
            {
                doc.PrintPage += (s, e) => e.Graphics.DrawString(m_Text.Text, Font, Brushes.Black, e.MarginBounds);
                doc.Print();
            }
        }
    }
}
