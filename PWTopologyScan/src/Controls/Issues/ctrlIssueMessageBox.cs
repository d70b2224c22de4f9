/*
 * Shows one message-box issue as an embedded control. The constructor copies the title and message
 * from the issue's clsMsgBoxData. It then picks an icon and a button set by masking its Typ with
 * the PWMB_ constants, and checks the radio button that matches the stored MessageReturn. Every
 * radio button is wired to rdButton_CheckedChanged, which writes the chosen answer straight back
 * into that same m_MsgBoxData; the checkbox handler writes ApplySameDeviceType back to the issue.
 * Done marks the issue Changed and then closes the UI, while Cancel only closes it, so an answer
 * already written stays in the data but the state is left untouched.
 */
using System;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

using PWBaseAddin;
using PWBaseAddin.TopologyScan;
using PWBaseAddin.TopologyScan.Classes;
using PWBaseAddin.TopologyScan.Classes.Issues;

using PWID;
using PWID.Enumerations;

namespace PWTopologyScan.Controls.Issues
{
    public partial class ctrlIssueMessageBox : ctrlIssueBase
    {
        /// <summary>
        /// Button-set codes use the low values and icon codes start at 16, and both are combined
        /// into one Typ value. The values overlap bitwise (5 holds the bits of 4 and 1, 3 holds
        /// those of 2 and 1, and 48 those of 32 and 16), so the tests below only give the right
        /// result in the order they are written.
        /// </summary>
        private const int PWMB_OKCANCEL = 1;
        private const int PWMB_ABORTRETRYIGNORE = 2;
        private const int PWMB_YESNOCANCEL = 3;
        private const int PWMB_YESNO = 4;
        private const int PWMB_RETRYCANCEL = 5;
        private const int PWMB_ICONERROR = 16;
        private const int PWMB_ICONQUESTION = 32;
        private const int PWMB_ICONEXCLAMATION = 48;
        private const int PWMB_ICONINFORMATION = 64;

        /// <summary>
        /// Answer data taken from the issue in the constructor. It stays null when the issue is not
        /// a clsIssueMessageBox, and the radio handler then does nothing.
        /// </summary>
        private clsMsgBoxData m_MsgBoxData = null;

        /// <summary>
        /// Does not call InitializeComponent, so an instance built this way has no child controls.
        /// </summary>
        private ctrlIssueMessageBox()
        {
        }

        public ctrlIssueMessageBox(clsIssueBase issue, clsPWAddin addin) : base (issue, addin, false)
        {
            InitializeComponent();

            if (issue.Node.IssueList.Count <= 1) // Keine Wahl nur anzeigen
            {
                btCancel.Visible = false;
                // btApply takes the freed Cancel position (Left 269 in the designer), so the
                // single Done button stays at the right edge.
                btApply.Left = btCancel.Left;
            }

            // For any other issue type the labels, icon and buttons stay as the designer left
            // them: empty text, no image and every answer button hidden.
            clsIssueMessageBox issueMessageBox = issue as clsIssueMessageBox;
            if (issueMessageBox != null)
            {
                this.m_MsgBoxData = (issueMessageBox).MsgBoxData;
                // Setting Checked can raise chkApplySameDeviceType_CheckedChanged, which writes
                // the same value back through the Issue property.
                chkApplySameDeviceType.Checked = (issueMessageBox).ApplySameDeviceType;

                lblMessageTitle.Text = this.m_MsgBoxData.Title;
                lblMessage.Text = this.m_MsgBoxData.Message;

                #region Setting Icon (Information, Exclamation, Question, Error)

                // Tests run from the largest icon value down. Typ 48 gives 48 & 64 = 0 and 48 & 48
                // = 48, so it shows Exclamation. Typ 32 gives 32 & 48 = 32, which is not 48, so it
                // falls through to Question. When no icon bit is set, picIcon keeps no image.
                if (((int)m_MsgBoxData.Typ & PWMB_ICONINFORMATION) == PWMB_ICONINFORMATION)
                {
                    picIcon.Image = System.Drawing.SystemIcons.Information.ToBitmap();
                }
                else if (((int)m_MsgBoxData.Typ & PWMB_ICONEXCLAMATION) == PWMB_ICONEXCLAMATION)
                {
                    picIcon.Image = System.Drawing.SystemIcons.Exclamation.ToBitmap();
                }
                else if (((int)m_MsgBoxData.Typ & PWMB_ICONQUESTION) == PWMB_ICONQUESTION)
                {
                    picIcon.Image = System.Drawing.SystemIcons.Question.ToBitmap();
                }
                else if (((int)m_MsgBoxData.Typ & PWMB_ICONERROR) == PWMB_ICONERROR)
                {
                    picIcon.Image = System.Drawing.SystemIcons.Error.ToBitmap();
                }

                #endregion

                #region Markieren des Default-Buttons

                // Checks the stored answer's button before the layout below decides which buttons
                // are visible. Each Checked = true also fires rdButton_CheckedChanged, which
                // writes the same answer back into m_MsgBoxData. A value outside these seven cases
                // leaves every button unchecked.
                switch (m_MsgBoxData.MessageReturn)
                {
                    case QuaneVelEnumMessageReturn.Abort:
                        rdButtonAbort.Checked = true;
                        break;
                    case QuaneVelEnumMessageReturn.Cancel:
                        rdButtonCancel.Checked = true;
                        break;
                    case QuaneVelEnumMessageReturn.Ignore:
                        rdButtonIgnore.Checked = true;
                        break;
                    case QuaneVelEnumMessageReturn.No:
                        rdButtonNo.Checked = true;
                        break;
                    case QuaneVelEnumMessageReturn.Ok:
                        rdButtonOK.Checked = true;
                        break;
                    case QuaneVelEnumMessageReturn.Retry:
                        rdButtonRetry.Checked = true;
                        break;
                    case QuaneVelEnumMessageReturn.Yes:
                        rdButtonYes.Checked = true;
                        break;
                }

                #endregion

                #region Init Button Layout ( (E)nabled, (C)hecked

                // 5 is tested first because its bits include those of 4 and 1. With Typ 4, 4 & 5 =
                // 4, which is not 5, so it falls to the Yes/No branch. With Typ 3, 3 & 4 = 0 and 3
                // & 3 = 3, giving Yes/No/Cancel. A Typ with none of the low bits set, such as 16
                // for an error icon alone, ends in the OK-only branch.
                if (((int)m_MsgBoxData.Typ & PWMB_RETRYCANCEL) == PWMB_RETRYCANCEL)
                {
                    // Show Retry and Cancel

                    rdButtonRetry.Visible = true;
                    rdButtonRetry.Checked = (m_MsgBoxData.MessageReturn == QuaneVelEnumMessageReturn.Retry);

                    rdButtonCancel.Visible = true;
                    rdButtonCancel.Checked = (m_MsgBoxData.MessageReturn == QuaneVelEnumMessageReturn.Cancel);
                }
                else if (((int)m_MsgBoxData.Typ & PWMB_YESNO) == PWMB_YESNO)
                {
                    // Show Yes and No

                    rdButtonYes.Visible = true;
                    rdButtonYes.Checked = (m_MsgBoxData.MessageReturn == QuaneVelEnumMessageReturn.Yes);
                    // Yes and No each move one slot to the right (Yes from 98 to 177, No from 177
                    // to 256), so the pair ends at the right edge where Cancel would stand.
                    rdButtonYes.Left = rdButtonNo.Left;

                    rdButtonNo.Visible = true;
                    rdButtonNo.Checked = (m_MsgBoxData.MessageReturn == QuaneVelEnumMessageReturn.No);
                    rdButtonNo.Left = rdButtonCancel.Left;
                }
                else if (((int)m_MsgBoxData.Typ & PWMB_YESNOCANCEL) == PWMB_YESNOCANCEL)
                {
                    // Show Yes, No and Cancel

                    rdButtonYes.Visible = true;
                    rdButtonYes.Checked = (m_MsgBoxData.MessageReturn == QuaneVelEnumMessageReturn.Yes);

                    rdButtonNo.Visible = true;
                    rdButtonNo.Checked = (m_MsgBoxData.MessageReturn == QuaneVelEnumMessageReturn.No);

                    rdButtonCancel.Visible = true;
                    rdButtonCancel.Checked = (m_MsgBoxData.MessageReturn == QuaneVelEnumMessageReturn.Cancel);
                }
                else if (((int)m_MsgBoxData.Typ & PWMB_ABORTRETRYIGNORE) == PWMB_ABORTRETRYIGNORE)
                {
                    // Show Abort, Retry and Ignore

                    rdButtonAbort.Visible = true;
                    rdButtonAbort.Checked = (m_MsgBoxData.MessageReturn == QuaneVelEnumMessageReturn.Abort);

                    rdButtonRetry.Visible = true;
                    rdButtonRetry.Checked = (m_MsgBoxData.MessageReturn == QuaneVelEnumMessageReturn.Retry);

                    rdButtonIgnore.Visible = true;
                    rdButtonIgnore.Checked = (m_MsgBoxData.MessageReturn == QuaneVelEnumMessageReturn.Ignore);
                }
                else if (((int)m_MsgBoxData.Typ & PWMB_OKCANCEL) == PWMB_OKCANCEL)
                {
                    // Show OK and Cancel

                    rdButtonOK.Visible = true;
                    rdButtonOK.Checked = (m_MsgBoxData.MessageReturn == QuaneVelEnumMessageReturn.Ok);

                    rdButtonCancel.Visible = true;
                    rdButtonCancel.Checked = (m_MsgBoxData.MessageReturn == QuaneVelEnumMessageReturn.Cancel);
                }
                else
                {
                    // Show OK

                    rdButtonOK.Visible = true;
                    // OK moves from 177 to Cancel's 256, so the lone button stays right-aligned.
                    rdButtonOK.Left = rdButtonCancel.Left;
                    rdButtonOK.Checked = (m_MsgBoxData.MessageReturn == QuaneVelEnumMessageReturn.Ok);
                }
                #endregion
            }
        }

        /// <summary>
        /// Releases the designer components before the base class disposes.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Eventhandler UI-Buttons

        /// <summary>
        /// Shared handler for all seven answer buttons. They sit in the same panel, so checking one
        /// unchecks the others, and this handler also fires for the button being unchecked. The
        /// rd.Checked test makes sure only the newly checked button writes its answer.
        /// </summary>
        private void rdButton_CheckedChanged(object sender, EventArgs e)
        {
            RadioButton rd = sender as RadioButton;

            if ((m_MsgBoxData != null)  &&  (rd != null)  && rd.Checked)
            {  
                if (rd == rdButtonAbort)
                {
                    m_MsgBoxData.MessageReturn = QuaneVelEnumMessageReturn.Abort;
                }
                else if (rd == rdButtonCancel)
                {
                    m_MsgBoxData.MessageReturn = QuaneVelEnumMessageReturn.Cancel;
                }
                else if (rd == rdButtonIgnore)
                {
                    m_MsgBoxData.MessageReturn = QuaneVelEnumMessageReturn.Ignore;
                }
                else if (rd == rdButtonNo)
                {
                    m_MsgBoxData.MessageReturn = QuaneVelEnumMessageReturn.No;
                }
                else if (rd == rdButtonOK)
                {
                    m_MsgBoxData.MessageReturn = QuaneVelEnumMessageReturn.Ok;
                }
                else if (rd == rdButtonRetry)
                {
                    m_MsgBoxData.MessageReturn = QuaneVelEnumMessageReturn.Retry;
                }
                else if (rd == rdButtonYes)
                {
                    m_MsgBoxData.MessageReturn = QuaneVelEnumMessageReturn.Yes;
                }
            }
        }

        private void chkApplySameDeviceType_CheckedChanged(object sender, EventArgs e)
        {
            // Writes through the base class's Issue property, not through the cast made in the
            // constructor, and does nothing for other issue types.
            clsIssueMessageBox myIssue = this.Issue as clsIssueMessageBox;
            if (myIssue != null)
                myIssue.ApplySameDeviceType = chkApplySameDeviceType.Checked;
        }

        private void btCancel_Click(object sender, EventArgs e)
        {
            IssueUIClosed();
        }

        private void btApply_Click(object sender, EventArgs e)
        {
            // The state is set to Changed before IssueUIClosed runs; btCancel_Click skips this
            // step.
            Issue.State = enumIssueState.Changed;
            IssueUIClosed();
        }
        #endregion // Eventhandler UI-Buttons
    }

}
