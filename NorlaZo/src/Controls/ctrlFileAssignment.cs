/*
 * Shows and edits which QuaneVel executable opens files of one extension, through three radio
 * buttons: none, 4.x and 5.x. UpdateExtension reads the current command under HKEY_CLASSES_ROOT to
 * pick the checked button. A user's change, handled in rdAssign_CheckedChanged, writes or deletes
 * the matching keys. m_ChangeBlocked keeps the load step from writing back.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;

using NorlaZo.Classes;
using NorlaZo.Classes.General;
using Microsoft.Win32;

namespace NorlaZo.Controls
{
    /// <summary>
    /// ToString of a member is used directly as the key name under HKEY_CLASSES_ROOT and as the
    /// suffix of the shell verb.
    /// </summary>
    public enum enumPWExtension
    {
        PW4 = 0, TPW,
        PW5, TP5
    }

    public partial class ctrlFileAssignment : UserControl
    {
        private enumPWExtension m_PWExtension;
        private bool m_ChangeBlocked;
        private bool m_PW5Needed = true;

        public ctrlFileAssignment()
        {
            InitializeComponent();

            UpdateEnableState();
            UpdateExtension();

            // Handlers are attached only after the initial load, so the constructor's Checked
            // changes never reach the registry.
            rdAssingNothing.CheckedChanged += new EventHandler(rdAssign_CheckedChanged);
            rdAssignPW4.CheckedChanged += new EventHandler(rdAssign_CheckedChanged);
            rdAssignPW5.CheckedChanged += new EventHandler(rdAssign_CheckedChanged);
        }

        private void UpdateEnableState()
        {
            // The 4.x option is enabled only when PW5Needed is false and 4.x was detected. The
            // none option is never disabled here.
            rdAssignPW4.Enabled = (m_PW5Needed == false) && clsQuaneVelInfo.PW4Installed;
            rdAssignPW5.Enabled = clsQuaneVelInfo.PW5Installed;
        }


        private void UpdateExtension()
        {
            string val = "";

            m_ChangeBlocked = true;

            lblExtension.Text = m_PWExtension.ToString();

            // Reads the default value of <ext>\shell\open<ext>\command, for example
            // PW5\shell\openPW5\command.
            val = clsRegistry.GetValue(Registry.ClassesRoot, m_PWExtension.ToString() + "\\shell\\open" + m_PWExtension.ToString(), "command", "", "");
            rdAssingNothing.Checked = true;

            if (val != "")
            {
                // A command matches when it starts with a quote followed by the detected
                // executable path, ignoring case. 4.x is tried first, and an unmatched command
                // leaves none checked.
                if (clsQuaneVelInfo.PW4Installed && val.StartsWith("\"" + clsQuaneVelInfo.PW4Executable, StringComparison.InvariantCultureIgnoreCase))
                {
                    rdAssignPW4.Checked = true;
                }
                else if (clsQuaneVelInfo.PW5Installed && val.StartsWith("\"" + clsQuaneVelInfo.PW5Executable, StringComparison.InvariantCultureIgnoreCase))
                {
                    rdAssignPW5.Checked = true;
                }
            }

            m_ChangeBlocked = false;
        }


        protected override void OnTextChanged(EventArgs e)
        {
            base.OnTextChanged(e);

            lblCaption.Text = Text;
        }

        [Browsable(true)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
        public override string Text
        {
            get { return base.Text; }
            set { base.Text = value; }
        }

        /// <summary>
        /// The default equals the enum's zero value, so the designer omits this property for
        /// controls left at PW4.
        /// </summary>
        [DefaultValue(enumPWExtension.PW4)]
        [Browsable(true)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
        public enumPWExtension Extension
        {
            get { return m_PWExtension; }
            set
            {
                if (m_PWExtension != value)
                {
                    m_PWExtension = value;
                    UpdateExtension();
                }
            }
        }

        [DefaultValue(true)]
        [Browsable(true)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)]
        public bool PW5Needed
        {
            get { return m_PW5Needed; }
            set
            {
                if (m_PW5Needed != value)
                {
                    m_PW5Needed = value;
                    UpdateEnableState();
                }
            }
        }

        private void rdAssign_CheckedChanged(object sender, EventArgs e)
        {
            // Checking one radio button unchecks its siblings, so this can run twice for one
            // click. Each run acts on the final Checked state.
            if (!m_ChangeBlocked)
            {
                if (rdAssingNothing.Checked)
                {
                    // Deletes the whole extension key and everything beneath it.
                    clsRegistry.DeleteKey(Registry.ClassesRoot, m_PWExtension.ToString(), "");
                }
                else
                {
                    string exe = "";
                    string type = "";

                    if (rdAssignPW4.Checked)
                    {
                        exe = "\"" + clsQuaneVelInfo.PW4Executable + "\" ";
                    }
                    else
                    {
                        exe = "\"" + clsQuaneVelInfo.PW5Executable + "\" ";
                    }

                    switch (m_PWExtension)
                    {
                        case enumPWExtension.TPW:
                        case enumPWExtension.TP5:
                            exe += "/TEMPLATE=";
                            type = "QuaneVel template file";
                            break;

                        case enumPWExtension.PW4:
                        case enumPWExtension.PW5:
                        default:
                            type = "QuaneVel project file";
                            break;
                    }

                    // For TP5 with 5.x chosen and executable E, the command becomes "E"
                    // /TEMPLATE="%1".
                    exe += "\"%1\"";

                    // Writes the type description as the extension key's default value, then
                    // "open" as the verb's default and the command line.
                    clsRegistry.SetValue(Registry.ClassesRoot, m_PWExtension.ToString(), "", "", type);
                    clsRegistry.SetValue(Registry.ClassesRoot, m_PWExtension.ToString() + "\\shell\\open" + m_PWExtension.ToString(), "", "", "open");
                    clsRegistry.SetValue(Registry.ClassesRoot, m_PWExtension.ToString() + "\\shell\\open" + m_PWExtension.ToString(), "command", "", exe);
                }
            }
        }
    }
}
