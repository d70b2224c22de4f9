using System;
using System.Windows.Forms;

namespace PWDC.Forms
{
    public partial class frmSaveMyScan
    {
        public static bool FactoryShowDialog(Interfaces.IDCUiWrapper wrapper, Classes.clsStateMachine statemachine, out string description, ref PWDC.Classes.Data.DataFile.enumTemplateSaveMode savemode)
        {
            bool retVal = false;

            description = "";

            using (var frm = new frmSaveMyScan(statemachine.Addin.MainLanguage))
            {
                frm.m_StateMachine = statemachine;

                if (!statemachine.Model.CommunicationItem.Scanable || savemode == Classes.Data.DataFile.enumTemplateSaveMode.CommunicationAndDevice)
                {
                    frm.rdSaveCommunicationOnly.Enabled = false;
                    frm.rdSaveDevice.Checked = true;
                }

                wrapper.ShowDialog(frm);

                if (frm.DialogResult == DialogResult.OK)
                {
                    description = frm.txtDescription.Text;

                    if (frm.rdSaveDevice.Checked)
                    {
                        savemode = PWDC.Classes.Data.DataFile.enumTemplateSaveMode.CommunicationAndDevice;
                    }
                    else
                    {
                        savemode = PWDC.Classes.Data.DataFile.enumTemplateSaveMode.Communication;
                    }

                    retVal = true;
                }
            }

            return retVal;
        }

        /// <summary> 
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary> 
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.lblState = new System.Windows.Forms.Label();
            this.txtDescription = new System.Windows.Forms.TextBox();
            this.btOK = new System.Windows.Forms.Button();
            this.btCancel = new System.Windows.Forms.Button();
            this.rdSaveCommunicationOnly = new System.Windows.Forms.RadioButton();
            this.rdSaveDevice = new System.Windows.Forms.RadioButton();
            this.SuspendLayout();
            // 
            // lblState
            // 
            this.lblState.Font = new System.Drawing.Font("Tahoma", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblState.ForeColor = System.Drawing.Color.DimGray;
            this.lblState.Location = new System.Drawing.Point(12, 9);
            this.lblState.Name = "lblState";
            this.lblState.Size = new System.Drawing.Size(331, 17);
            this.lblState.TabIndex = 0;
            this.lblState.Text = "Description of favorite";
            this.lblState.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // txtDescription
            // 
            this.txtDescription.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.txtDescription.Font = new System.Drawing.Font("Tahoma", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.txtDescription.ForeColor = System.Drawing.Color.DimGray;
            this.txtDescription.Location = new System.Drawing.Point(16, 40);
            this.txtDescription.Name = "txtDescription";
            this.txtDescription.Size = new System.Drawing.Size(422, 27);
            this.txtDescription.TabIndex = 0;
            // 
            // btOK
            // 
            this.btOK.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btOK.Font = new System.Drawing.Font("Tahoma", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.btOK.ForeColor = System.Drawing.Color.DimGray;
            this.btOK.Location = new System.Drawing.Point(228, 173);
            this.btOK.Name = "btOK";
            this.btOK.Size = new System.Drawing.Size(102, 32);
            this.btOK.TabIndex = 3;
            this.btOK.Text = "&OK";
            this.btOK.UseVisualStyleBackColor = true;
            this.btOK.Click += new System.EventHandler(this.btOK_Click);
            // 
            // btCancel
            // 
            this.btCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btCancel.FlatStyle = System.Windows.Forms.FlatStyle.Flat;
            this.btCancel.Font = new System.Drawing.Font("Tahoma", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.btCancel.ForeColor = System.Drawing.Color.DimGray;
            this.btCancel.Location = new System.Drawing.Point(336, 173);
            this.btCancel.Name = "btCancel";
            this.btCancel.Size = new System.Drawing.Size(102, 32);
            this.btCancel.TabIndex = 4;
            this.btCancel.Text = "&Cancel";
            this.btCancel.UseVisualStyleBackColor = true;
            this.btCancel.Click += new System.EventHandler(this.btCancel_Click);
            // 
            // rdSaveCommunicationOnly
            // 
            this.rdSaveCommunicationOnly.AutoSize = true;
            this.rdSaveCommunicationOnly.Checked = true;
            this.rdSaveCommunicationOnly.Location = new System.Drawing.Point(27, 84);
            this.rdSaveCommunicationOnly.Name = "rdSaveCommunicationOnly";
            this.rdSaveCommunicationOnly.Size = new System.Drawing.Size(208, 23);
            this.rdSaveCommunicationOnly.TabIndex = 1;
            this.rdSaveCommunicationOnly.TabStop = true;
            this.rdSaveCommunicationOnly.Text = "Save communication only";
            this.rdSaveCommunicationOnly.UseVisualStyleBackColor = true;
            // 
            // rdSaveDevice
            // 
            this.rdSaveDevice.AutoSize = true;
            this.rdSaveDevice.Location = new System.Drawing.Point(27, 123);
            this.rdSaveDevice.Name = "rdSaveDevice";
            this.rdSaveDevice.Size = new System.Drawing.Size(109, 23);
            this.rdSaveDevice.TabIndex = 2;
            this.rdSaveDevice.Text = "Save device";
            this.rdSaveDevice.UseVisualStyleBackColor = true;
            // 
            // frmSaveMyScan
            // 
            this.AcceptButton = this.btOK;
            this.AutoScaleDimensions = new System.Drawing.SizeF(96F, 96F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
            this.BackColor = System.Drawing.Color.White;
            this.CancelButton = this.btCancel;
            this.ClientSize = new System.Drawing.Size(450, 219);
            this.ControlBox = false;
            this.Controls.Add(this.rdSaveDevice);
            this.Controls.Add(this.rdSaveCommunicationOnly);
            this.Controls.Add(this.btCancel);
            this.Controls.Add(this.btOK);
            this.Controls.Add(this.txtDescription);
            this.Controls.Add(this.lblState);
            this.Font = new System.Drawing.Font("Tahoma", 12F);
            this.ForeColor = System.Drawing.Color.DimGray;
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.Location = new System.Drawing.Point(90, 49);
            this.Name = "frmSaveMyScan";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent;
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.Label lblState;
        private System.Windows.Forms.TextBox txtDescription;
        private System.Windows.Forms.Button btOK;
        private System.Windows.Forms.Button btCancel;
        private System.Windows.Forms.RadioButton rdSaveCommunicationOnly;
        private System.Windows.Forms.RadioButton rdSaveDevice;
    }
}
