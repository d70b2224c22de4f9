namespace PWTopologyScan.Controls.Issues
{
    partial class ctrlIssueMessageBox
    {
        /// <summary> 
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        #region Component Designer generated code

        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.panelUI = new System.Windows.Forms.Panel();
            this.picIcon = new System.Windows.Forms.PictureBox();
            this.chkApplySameDeviceType = new System.Windows.Forms.CheckBox();
            this.rdButtonAbort = new System.Windows.Forms.RadioButton();
            this.rdButtonYes = new System.Windows.Forms.RadioButton();
            this.rdButtonNo = new System.Windows.Forms.RadioButton();
            this.lblMessage = new System.Windows.Forms.Label();
            this.lblMessageTitle = new System.Windows.Forms.Label();
            this.rdButtonIgnore = new System.Windows.Forms.RadioButton();
            this.rdButtonCancel = new System.Windows.Forms.RadioButton();
            this.rdButtonRetry = new System.Windows.Forms.RadioButton();
            this.rdButtonOK = new System.Windows.Forms.RadioButton();
            this.panelButtonsBottom = new System.Windows.Forms.Panel();
            this.btApply = new PWUtil5.ButtonLibrary.CommandButton();
            this.btCancel = new PWUtil5.ButtonLibrary.CommandButton();
            this.panelUI.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.picIcon)).BeginInit();
            this.panelButtonsBottom.SuspendLayout();
            this.SuspendLayout();
            // 
            // panelUI
            // 
            this.panelUI.Controls.Add(this.panelButtonsBottom);
            this.panelUI.Controls.Add(this.picIcon);
            this.panelUI.Controls.Add(this.chkApplySameDeviceType);
            this.panelUI.Controls.Add(this.rdButtonAbort);
            this.panelUI.Controls.Add(this.rdButtonYes);
            this.panelUI.Controls.Add(this.rdButtonNo);
            this.panelUI.Controls.Add(this.lblMessage);
            this.panelUI.Controls.Add(this.lblMessageTitle);
            this.panelUI.Controls.Add(this.rdButtonIgnore);
            this.panelUI.Controls.Add(this.rdButtonCancel);
            this.panelUI.Controls.Add(this.rdButtonRetry);
            this.panelUI.Controls.Add(this.rdButtonOK);
            this.panelUI.Dock = System.Windows.Forms.DockStyle.Fill;
            this.panelUI.Location = new System.Drawing.Point(0, 36);
            this.panelUI.Name = "panelUI";
            this.panelUI.Size = new System.Drawing.Size(345, 240);
            this.panelUI.TabIndex = 1;
            // 
            // picIcon
            // 
            this.picIcon.Location = new System.Drawing.Point(15, 65);
            this.picIcon.Name = "picIcon";
            this.picIcon.Size = new System.Drawing.Size(51, 73);
            this.picIcon.TabIndex = 10;
            this.picIcon.TabStop = false;
            // 
            // chkApplySameDeviceType
            // 
            this.chkApplySameDeviceType.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.chkApplySameDeviceType.Location = new System.Drawing.Point(16, 183);
            this.chkApplySameDeviceType.Name = "chkApplySameDeviceType";
            this.chkApplySameDeviceType.Size = new System.Drawing.Size(312, 17);
            this.chkApplySameDeviceType.TabIndex = 9;
            this.chkApplySameDeviceType.Text = "Apply for all instances of same device type";
            this.chkApplySameDeviceType.UseVisualStyleBackColor = true;
            this.chkApplySameDeviceType.CheckedChanged += new System.EventHandler(this.chkApplySameDeviceType_CheckedChanged);
            // 
            // rdButtonAbort
            // 
            this.rdButtonAbort.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.rdButtonAbort.Appearance = System.Windows.Forms.Appearance.Button;
            this.rdButtonAbort.Location = new System.Drawing.Point(98, 156);
            this.rdButtonAbort.Name = "rdButtonAbort";
            this.rdButtonAbort.Size = new System.Drawing.Size(73, 23);
            this.rdButtonAbort.TabIndex = 7;
            this.rdButtonAbort.TabStop = true;
            this.rdButtonAbort.Text = "&Abort";
            this.rdButtonAbort.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            this.rdButtonAbort.UseVisualStyleBackColor = true;
            this.rdButtonAbort.Visible = false;
            this.rdButtonAbort.CheckedChanged += new System.EventHandler(this.rdButton_CheckedChanged);
            // 
            // rdButtonYes
            // 
            this.rdButtonYes.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.rdButtonYes.Appearance = System.Windows.Forms.Appearance.Button;
            this.rdButtonYes.Location = new System.Drawing.Point(98, 156);
            this.rdButtonYes.Name = "rdButtonYes";
            this.rdButtonYes.Size = new System.Drawing.Size(73, 23);
            this.rdButtonYes.TabIndex = 4;
            this.rdButtonYes.TabStop = true;
            this.rdButtonYes.Text = "&Yes";
            this.rdButtonYes.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            this.rdButtonYes.UseVisualStyleBackColor = true;
            this.rdButtonYes.Visible = false;
            this.rdButtonYes.CheckedChanged += new System.EventHandler(this.rdButton_CheckedChanged);
            // 
            // rdButtonNo
            // 
            this.rdButtonNo.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.rdButtonNo.Appearance = System.Windows.Forms.Appearance.Button;
            this.rdButtonNo.Location = new System.Drawing.Point(177, 156);
            this.rdButtonNo.Name = "rdButtonNo";
            this.rdButtonNo.Size = new System.Drawing.Size(73, 23);
            this.rdButtonNo.TabIndex = 3;
            this.rdButtonNo.TabStop = true;
            this.rdButtonNo.Text = "&No";
            this.rdButtonNo.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            this.rdButtonNo.UseVisualStyleBackColor = true;
            this.rdButtonNo.Visible = false;
            this.rdButtonNo.CheckedChanged += new System.EventHandler(this.rdButton_CheckedChanged);
            // 
            // lblMessage
            // 
            this.lblMessage.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.lblMessage.Location = new System.Drawing.Point(63, 67);
            this.lblMessage.Name = "lblMessage";
            this.lblMessage.Size = new System.Drawing.Size(266, 72);
            this.lblMessage.TabIndex = 1;
            this.lblMessage.Tag = "NOLANG";
            // 
            // lblMessageTitle
            // 
            this.lblMessageTitle.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.lblMessageTitle.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblMessageTitle.Location = new System.Drawing.Point(15, 31);
            this.lblMessageTitle.Name = "lblMessageTitle";
            this.lblMessageTitle.Size = new System.Drawing.Size(315, 22);
            this.lblMessageTitle.TabIndex = 0;
            this.lblMessageTitle.Tag = "NOLANG";
            // 
            // rdButtonIgnore
            // 
            this.rdButtonIgnore.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.rdButtonIgnore.Appearance = System.Windows.Forms.Appearance.Button;
            this.rdButtonIgnore.Location = new System.Drawing.Point(256, 156);
            this.rdButtonIgnore.Name = "rdButtonIgnore";
            this.rdButtonIgnore.Size = new System.Drawing.Size(73, 23);
            this.rdButtonIgnore.TabIndex = 8;
            this.rdButtonIgnore.TabStop = true;
            this.rdButtonIgnore.Text = "&Ignore";
            this.rdButtonIgnore.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            this.rdButtonIgnore.UseVisualStyleBackColor = true;
            this.rdButtonIgnore.Visible = false;
            this.rdButtonIgnore.CheckedChanged += new System.EventHandler(this.rdButton_CheckedChanged);
            // 
            // rdButtonCancel
            // 
            this.rdButtonCancel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.rdButtonCancel.Appearance = System.Windows.Forms.Appearance.Button;
            this.rdButtonCancel.Location = new System.Drawing.Point(256, 156);
            this.rdButtonCancel.Name = "rdButtonCancel";
            this.rdButtonCancel.Size = new System.Drawing.Size(73, 23);
            this.rdButtonCancel.TabIndex = 2;
            this.rdButtonCancel.TabStop = true;
            this.rdButtonCancel.Text = "&Cancel";
            this.rdButtonCancel.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            this.rdButtonCancel.UseVisualStyleBackColor = true;
            this.rdButtonCancel.Visible = false;
            this.rdButtonCancel.CheckedChanged += new System.EventHandler(this.rdButton_CheckedChanged);
            // 
            // rdButtonRetry
            // 
            this.rdButtonRetry.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.rdButtonRetry.Appearance = System.Windows.Forms.Appearance.Button;
            this.rdButtonRetry.Location = new System.Drawing.Point(177, 156);
            this.rdButtonRetry.Name = "rdButtonRetry";
            this.rdButtonRetry.Size = new System.Drawing.Size(73, 23);
            this.rdButtonRetry.TabIndex = 6;
            this.rdButtonRetry.TabStop = true;
            this.rdButtonRetry.Text = "&Retry";
            this.rdButtonRetry.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            this.rdButtonRetry.UseVisualStyleBackColor = true;
            this.rdButtonRetry.Visible = false;
            this.rdButtonRetry.CheckedChanged += new System.EventHandler(this.rdButton_CheckedChanged);
            // 
            // rdButtonOK
            // 
            this.rdButtonOK.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.rdButtonOK.Appearance = System.Windows.Forms.Appearance.Button;
            this.rdButtonOK.Location = new System.Drawing.Point(177, 156);
            this.rdButtonOK.Name = "rdButtonOK";
            this.rdButtonOK.Size = new System.Drawing.Size(73, 23);
            this.rdButtonOK.TabIndex = 5;
            this.rdButtonOK.TabStop = true;
            this.rdButtonOK.Text = "&OK";
            this.rdButtonOK.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            this.rdButtonOK.UseVisualStyleBackColor = true;
            this.rdButtonOK.Visible = false;
            this.rdButtonOK.CheckedChanged += new System.EventHandler(this.rdButton_CheckedChanged);
            // 
            // panelButtonsBottom
            // 
            this.panelButtonsBottom.Controls.Add(this.btApply);
            this.panelButtonsBottom.Controls.Add(this.btCancel);
            this.panelButtonsBottom.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.panelButtonsBottom.Location = new System.Drawing.Point(0, 207);
            this.panelButtonsBottom.Name = "panelButtonsBottom";
            this.panelButtonsBottom.Size = new System.Drawing.Size(345, 33);
            this.panelButtonsBottom.TabIndex = 11;
            // 
            // btApply
            // 
            this.btApply.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btApply.Location = new System.Drawing.Point(190, 6);
            this.btApply.Name = "btApply";
            this.btApply.Size = new System.Drawing.Size(73, 22);
            this.btApply.TabIndex = 2;
            this.btApply.Text = "&Done";
            this.btApply.UseVisualStyleBackColor = true;
            this.btApply.Click += new System.EventHandler(this.btApply_Click);
            // 
            // btCancel
            // 
            this.btCancel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btCancel.Location = new System.Drawing.Point(269, 6);
            this.btCancel.Name = "btCancel";
            this.btCancel.Size = new System.Drawing.Size(73, 22);
            this.btCancel.TabIndex = 1;
            this.btCancel.Text = "&Cancel";
            this.btCancel.UseVisualStyleBackColor = true;
            this.btCancel.Click += new System.EventHandler(this.btCancel_Click);
            // 
            // ctrlIssueMessageBox
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.SystemColors.Control;
            this.Controls.Add(this.panelUI);
            this.Name = "ctrlIssueMessageBox";
            this.Size = new System.Drawing.Size(345, 276);
            this.Controls.SetChildIndex(this.panelUI, 0);
            this.panelUI.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.picIcon)).EndInit();
            this.panelButtonsBottom.ResumeLayout(false);
            this.ResumeLayout(false);
        }

        #endregion
        private System.Windows.Forms.Panel panelUI;
        private System.Windows.Forms.Panel panelButtonsBottom;

        private PWUtil5.ButtonLibrary.CommandButton btApply;
        private PWUtil5.ButtonLibrary.CommandButton btCancel;
        private System.Windows.Forms.PictureBox picIcon;

        #region Controls

        private System.Windows.Forms.Label lblMessage;
        private System.Windows.Forms.Label lblMessageTitle;
        private System.Windows.Forms.RadioButton rdButtonCancel;
        private System.Windows.Forms.RadioButton rdButtonNo;
        private System.Windows.Forms.RadioButton rdButtonYes;
        private System.Windows.Forms.RadioButton rdButtonOK;
        private System.Windows.Forms.RadioButton rdButtonRetry;
        private System.Windows.Forms.RadioButton rdButtonAbort;
        private System.Windows.Forms.RadioButton rdButtonIgnore;
        private System.Windows.Forms.CheckBox chkApplySameDeviceType;

        #endregion

    }
}
