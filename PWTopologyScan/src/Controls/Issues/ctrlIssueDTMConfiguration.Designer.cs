namespace PWTopologyScan.Controls.Issues
{
    partial class ctrlIssueDTMConfiguration
    {
        /// <summary> 
        /// Erforderliche Designervariable.
        /// </summary>
        private System.ComponentModel.IContainer components;

        #region Vom Komponenten-Designer generierter Code

        /// <summary> 
        /// Erforderliche Methode für die Designerunterstützung. 
        /// Der Inhalt der Methode darf nicht mit dem Code-Editor geändert werden.
        /// </summary>
        private void InitializeComponent()
        {
            this.buttonBar = new PWUtil5.ButtonLibrary.ButtonBar();
            this.btClose = new PWUtil5.ButtonLibrary.CommandButton();
            this.panelUI = new System.Windows.Forms.Panel();
            this.panelSelectUI = new System.Windows.Forms.Panel();
            this.btSelect = new System.Windows.Forms.Button();
            this.lblIssueReason = new System.Windows.Forms.Label();
            this.buttonBar.SuspendLayout();
            this.panelSelectUI.SuspendLayout();
            this.SuspendLayout();
            // 
            // buttonBar
            // 
            this.buttonBar.Controls.Add(this.btClose);
            this.buttonBar.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.buttonBar.Location = new System.Drawing.Point(0, 243);
            this.buttonBar.Name = "buttonBar";
            this.buttonBar.Size = new System.Drawing.Size(345, 33);
            this.buttonBar.TabIndex = 0;
            this.buttonBar.Text = "buttonBar1";
            this.buttonBar.UseMaxLeftOffset = false;
            this.buttonBar.Visible = false;
            // 
            // btClose
            // 
            this.btClose.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btClose.Location = new System.Drawing.Point(269, 6);
            this.btClose.Name = "btClose";
            this.btClose.Size = new System.Drawing.Size(73, 22);
            this.btClose.TabIndex = 0;
            this.btClose.Text = "&Done";
            this.btClose.UseVisualStyleBackColor = true;
            this.btClose.Click += new System.EventHandler(this.btClose_Click);
            // 
            // panelUI
            // 
            this.panelUI.Dock = System.Windows.Forms.DockStyle.Fill;
            this.panelUI.Location = new System.Drawing.Point(0, 36);
            this.panelUI.Name = "panelUI";
            this.panelUI.Size = new System.Drawing.Size(345, 240);
            this.panelUI.TabIndex = 1;
            this.panelUI.Visible = false;
            // 
            // panelSelectUI
            // 
            this.panelSelectUI.Controls.Add(this.btSelect);
            this.panelSelectUI.Controls.Add(this.lblIssueReason);
            this.panelSelectUI.Dock = System.Windows.Forms.DockStyle.Fill;
            this.panelSelectUI.Location = new System.Drawing.Point(0, 36);
            this.panelSelectUI.Name = "panelSelectUI";
            this.panelSelectUI.Size = new System.Drawing.Size(345, 207);
            this.panelSelectUI.TabIndex = 1;
            // 
            // btSelect
            // 
            this.btSelect.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.btSelect.Location = new System.Drawing.Point(30, 84);
            this.btSelect.Name = "btSelect";
            this.btSelect.Size = new System.Drawing.Size(279, 25);
            this.btSelect.TabIndex = 1;
            this.btSelect.Text = "Select DTM dialog";
            this.btSelect.UseVisualStyleBackColor = true;
            this.btSelect.Click += new System.EventHandler(this.btSelect_Click);
            // 
            // lblIssueReason
            // 
            this.lblIssueReason.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.lblIssueReason.Location = new System.Drawing.Point(12, 6);
            this.lblIssueReason.Name = "lblIssueReason";
            this.lblIssueReason.Size = new System.Drawing.Size(330, 17);
            this.lblIssueReason.TabIndex = 0;
            this.lblIssueReason.Tag = "NOLANG";
            this.lblIssueReason.Text = "#ISSUE REASON#";
            // 
            // ctrlIssueDTMConfiguration
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.SystemColors.Control;
            this.Controls.Add(this.panelSelectUI);
            this.Controls.Add(this.buttonBar);
            this.Controls.Add(this.panelUI);
            this.Name = "ctrlIssueDTMConfiguration";
            this.Size = new System.Drawing.Size(345, 276);
            this.Controls.SetChildIndex(this.panelUI, 0);
            this.Controls.SetChildIndex(this.buttonBar, 0);
            this.Controls.SetChildIndex(this.panelSelectUI, 0);
            this.buttonBar.ResumeLayout(false);
            this.panelSelectUI.ResumeLayout(false);
            this.ResumeLayout(false);

        }

        #endregion

        private PWUtil5.ButtonLibrary.ButtonBar buttonBar;
        private PWUtil5.ButtonLibrary.CommandButton btClose;
        private System.Windows.Forms.Panel panelUI;
        private System.Windows.Forms.Panel panelSelectUI;
        private System.Windows.Forms.Label lblIssueReason;
        private System.Windows.Forms.Button btSelect;
    }
}
