/*
 * Dialog that asks for a description and a save mode before the current scan is stored as a
 * favorite. The static FactoryShowDialog builds it with the Addin's main language, sets
 * m_StateMachine, shows it through the UI wrapper, and reads the text and radio buttons only when
 * DialogResult is OK. btOK_Click checks the text against existing favorites, so m_StateMachine
 * must be set before the form is shown.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using PWDC.Classes;
using PWDC.Classes.Data.DataFile;
using PWDC.Interfaces;
using PWUtil.Language.Classes;
using System.Globalization;

namespace PWDC.Forms
{
    public partial class frmSaveMyScan : Form
    {
        private clsStateMachine m_StateMachine;
        private ControlLanguageHelper m_ControlLanguageHelper;

        #region Constructor
        private frmSaveMyScan()
        {
            InitializeComponent();
        }

        private frmSaveMyScan(Language language)
            : this()
        {
            // Runs after this(), so the controls whose texts the helper handles already exist.
            m_ControlLanguageHelper = new ControlLanguageHelper(language, this, null, true);
            m_ControlLanguageHelper.Update();
        }
        #endregion

        #region Button-Listeners

        private void btOK_Click(object sender, EventArgs e)
        {
            var keepDialogOpen = false;
            var saveConfirmed = true;

            string description = txtDescription.Text;

            // The comparison ignores case under the invariant culture, so 'Pump' matches an
            // existing 'PUMP'; every branch breaks, so only the first match counts.
            foreach (clsDataFileBase item in m_StateMachine.Model.MyScanList)
            {
                if (string.Compare(item.Caption, description, true, CultureInfo.InvariantCulture) == 0)
                {
                    var res = MessageBox.Show(this,
                                              m_StateMachine.Addin.GetText(enumTextItem.TemplateAlreadyExists),
                                              m_StateMachine.Addin.Title, MessageBoxButtons.YesNoCancel,
                                              MessageBoxIcon.Question,
                                              MessageBoxDefaultButton.Button1);

                    // Cancel leaves DialogResult unset and the form open for a new description.
                    if (res == DialogResult.Cancel)
                    {
                        keepDialogOpen = true;
                        break;
                    }

                    // No closes the form without OK, so FactoryShowDialog returns false.
                    if (res == DialogResult.No)
                    {
                        saveConfirmed = false;
                        break;
                    }

                    // Yes deletes the existing entry first; the cast throws if it is not a
                    // clsDataFileTemplate.
                    var delList = new List<clsDataFileTemplate>();
                    delList.Add((clsDataFileTemplate)item);
                    m_StateMachine.Model.MyScanDelete(delList);
                    break;
                }
            }

            if (!keepDialogOpen)
            {
                if (saveConfirmed)
                {
                    DialogResult = DialogResult.OK;
                }

                Close();
            }
        }

        private void btCancel_Click(object sender, EventArgs e)
        {
            Close();
        }

        #endregion
    }
}
