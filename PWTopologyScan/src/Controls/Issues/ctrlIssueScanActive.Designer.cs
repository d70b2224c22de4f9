namespace PWTopologyScan.Controls.Issues
{
    partial class ctrlIssueScanActive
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
            this.panelUI = new System.Windows.Forms.Panel();
            this.lblProgress = new System.Windows.Forms.Label();
            this.progressBar = new System.Windows.Forms.ProgressBar();
            this.lblScanNode = new System.Windows.Forms.Label();
            this.panelUI.SuspendLayout();
            this.SuspendLayout();
            // 
            // panelUI
            // 
            this.panelUI.Controls.Add(this.lblProgress);
            this.panelUI.Controls.Add(this.progressBar);
            this.panelUI.Controls.Add(this.lblScanNode);
            this.panelUI.Dock = System.Windows.Forms.DockStyle.Fill;
            this.panelUI.Location = new System.Drawing.Point(0, 36);
            this.panelUI.Name = "panelUI";
            this.panelUI.Size = new System.Drawing.Size(345, 240);
            this.panelUI.TabIndex = 1;
            // 
            // lblProgress
            // 
            this.lblProgress.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.lblProgress.Location = new System.Drawing.Point(7, 116);
            this.lblProgress.Name = "lblProgress";
            this.lblProgress.Size = new System.Drawing.Size(334, 123);
            this.lblProgress.TabIndex = 2;
            this.lblProgress.Tag = "NOLANG";
            this.lblProgress.Text = "#PROGRESS#";
            // 
            // progressBar
            // 
            this.progressBar.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.progressBar.Location = new System.Drawing.Point(4, 90);
            this.progressBar.Name = "progressBar";
            this.progressBar.Size = new System.Drawing.Size(338, 19);
            this.progressBar.TabIndex = 1;
            // 
            // lblScanNode
            // 
            this.lblScanNode.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.lblScanNode.Location = new System.Drawing.Point(3, 72);
            this.lblScanNode.Name = "lblScanNode";
            this.lblScanNode.Size = new System.Drawing.Size(339, 15);
            this.lblScanNode.TabIndex = 0;
            this.lblScanNode.Tag = "NOLANG";
            this.lblScanNode.Text = "#Scanning Node#";
            // 
            // ctrlIssueScanActive
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.SystemColors.Control;
            this.Controls.Add(this.panelUI);
            this.Name = "ctrlIssueScanActive";
            this.Size = new System.Drawing.Size(345, 276);
            this.Controls.SetChildIndex(this.panelUI, 0);
            this.panelUI.ResumeLayout(false);
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.Panel panelUI;
        private System.Windows.Forms.ProgressBar progressBar;
        private System.Windows.Forms.Label lblScanNode;
        private System.Windows.Forms.Label lblProgress;
    }
}
