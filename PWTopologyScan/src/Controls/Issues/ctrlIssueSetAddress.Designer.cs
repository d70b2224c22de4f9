namespace PWTopologyScan.Controls.Issues
{
    partial class ctrlIssueSetAddress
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
            this.lblExplain = new System.Windows.Forms.Label();
            this.panelButtonsBottom = new System.Windows.Forms.Panel();
            this.btSetDeviceAddress = new System.Windows.Forms.Button();
            this.btApply = new PWUtil5.ButtonLibrary.CommandButton();
            this.btCancel = new PWUtil5.ButtonLibrary.CommandButton();
            this.panelUI.SuspendLayout();
            this.panelButtonsBottom.SuspendLayout();
            this.SuspendLayout();
            // 
            // panelUI
            // 
            this.panelUI.Controls.Add(this.lblExplain);
            this.panelUI.Controls.Add(this.panelButtonsBottom);
            this.panelUI.Dock = System.Windows.Forms.DockStyle.Fill;
            this.panelUI.Location = new System.Drawing.Point(0, 36);
            this.panelUI.Name = "panelUI";
            this.panelUI.Size = new System.Drawing.Size(345, 240);
            this.panelUI.TabIndex = 1;
            // 
            // lblExplain
            // 
            this.lblExplain.Dock = System.Windows.Forms.DockStyle.Fill;
            this.lblExplain.Location = new System.Drawing.Point(0, 0);
            this.lblExplain.Name = "lblExplain";
            this.lblExplain.Size = new System.Drawing.Size(345, 207);
            this.lblExplain.TabIndex = 0;
            this.lblExplain.Text = "Automatic setting of address was no possible.  Please update the device address.";
            this.lblExplain.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // panelButtonsBottom
            // 
            this.panelButtonsBottom.Controls.Add(this.btSetDeviceAddress);
            this.panelButtonsBottom.Controls.Add(this.btApply);
            this.panelButtonsBottom.Controls.Add(this.btCancel);
            this.panelButtonsBottom.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.panelButtonsBottom.Location = new System.Drawing.Point(0, 207);
            this.panelButtonsBottom.Name = "panelButtonsBottom";
            this.panelButtonsBottom.Size = new System.Drawing.Size(345, 33);
            this.panelButtonsBottom.TabIndex = 9;
            // 
            // btSetDeviceAddress
            // 
            this.btSetDeviceAddress.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btSetDeviceAddress.Location = new System.Drawing.Point(69, 6);
            this.btSetDeviceAddress.Name = "btSetDeviceAddress";
            this.btSetDeviceAddress.Size = new System.Drawing.Size(115, 22);
            this.btSetDeviceAddress.TabIndex = 10;
            this.btSetDeviceAddress.Text = "&Set device address";
            this.btSetDeviceAddress.UseVisualStyleBackColor = true;
            this.btSetDeviceAddress.Click += new System.EventHandler(this.btSetDeviceAddress_Click);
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
            // ctrlIssueSetAddress
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.SystemColors.Control;
            this.Controls.Add(this.panelUI);
            this.Name = "ctrlIssueSetAddress";
            this.Size = new System.Drawing.Size(345, 276);
            this.Controls.SetChildIndex(this.panelUI, 0);
            this.panelUI.ResumeLayout(false);
            this.panelButtonsBottom.ResumeLayout(false);
            this.ResumeLayout(false);
        }

        #endregion
        private System.Windows.Forms.Panel panelUI;
        private System.Windows.Forms.Panel panelButtonsBottom;
        private PWUtil5.ButtonLibrary.CommandButton btApply;
        private PWUtil5.ButtonLibrary.CommandButton btCancel;
        private System.Windows.Forms.Label lblExplain;
        private System.Windows.Forms.Button btSetDeviceAddress;
    }
}
