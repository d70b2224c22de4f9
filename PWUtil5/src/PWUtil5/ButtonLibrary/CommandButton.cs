/*
 * A Button that shortens its caption to fit its width and shows the full caption in a tooltip
 * whenever it is shortened. Setting Text stores the full caption in m_Text and calls UpdateText,
 * and OnResize calls UpdateText again, so the shown text is recomputed whenever either changes.
 * The Text getter returns the shown, possibly shortened, text, not m_Text.
 */
using System;
using System.Windows.Forms;
using System.ComponentModel;

namespace PWUtil5.ButtonLibrary
{
    public class CommandButton : Button
    {
        #region Component Designer generated code

        /// <summary>
        /// Erforderliche Designervariable.
        /// </summary>
        private System.ComponentModel.IContainer components;
        private ToolTip toolTip;

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.toolTip = new System.Windows.Forms.ToolTip(this.components);
        }
        #endregion

        /// <summary>
        /// Pixels subtracted from Width to get the room the caption may use.
        /// </summary>
        private const int CBUTTONBORDERSIZE = 6;
        private string m_Text = "";

        public CommandButton()
        {

            //
            // Erforderlich für die Windows.Forms-Klassenstruktur
            //
            InitializeComponent();
        }

        /// <summary>
        /// Die verwendeten Ressourcen bereinigen.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (components != null)
                {
                    components.Dispose();
                }
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Drops one trailing character at a time until the text fits within Width minus 6,
        /// measuring "..." appended once it has been shortened. Say 54 pixels are free, "Delete" is
        /// too wide but "Del..." fits: the caption becomes "Del..." and the tooltip shows "Delete".
        /// A one-character remainder is shown without "...".
        /// </summary>
        void UpdateText()
        {
            string Text;
            System.Drawing.SizeF size;

            if (m_Text.Length <= 0)
            {
                Text = m_Text;
            }
            else
            {
                System.Drawing.Graphics grfx = this.CreateGraphics();
                Text = m_Text;
                while (Text.Length > 0)
                {
                    if (Text.Length == m_Text.Length)
                    {
                        size = grfx.MeasureString(Text, this.Font);
                    }
                    else
                    {
                        size = grfx.MeasureString(Text + "...", this.Font);
                    }
                    if (size.Width <= (this.Width - CBUTTONBORDERSIZE))
                    {
                        if ((Text.Length > 1) && (Text.Length < m_Text.Length))
                        {
                            Text = Text + "...";
                        }
                        break;
                    }
                    Text = Text.Substring(0, Text.Length-1);
                }
                // If nothing fits or only the WinForms mnemonic prefix "&" remains, the caption
                // falls back to the first character, or the first two when the first is "&", so a
                // visible character is kept.
                if ((Text == "&") || (Text.Length <= 0))
                {
                    Text = m_Text.Substring(0,1);
                    if (Text == "&")
                    {
                        Text = m_Text.Substring(0, 2);
                    }
                }
                grfx.Dispose();
            }
            base.Text = Text; 
            // The tooltip carries the full caption only while the shown text differs from it;
            // otherwise it is cleared.
            if (Text != m_Text)
            {
                toolTip.SetToolTip(this, m_Text);
            }
            else
            {
                toolTip.SetToolTip(this, "");
            }
        }

        public override string Text
        {
            get
            {
                return base.Text;
            }

            set
            {
                m_Text = value;
                UpdateText();
            }
        }

        /// <summary>
        /// Recomputes the caption first, so base handling sees the text for the new width.
        /// </summary>
        protected override void OnResize(EventArgs e)
        {
            UpdateText();
            base.OnResize(e);
        }
    }
}
