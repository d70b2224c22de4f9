namespace PWTopologyScan.Controls.Issues
{
    partial class ctrlIssueListItem
    {
        /// <summary> 
        /// Erforderliche Designervariable.
        /// </summary>
        private System.ComponentModel.IContainer components;
        private System.Windows.Forms.ImageList imageList;

        /// <summary> 
        /// Verwendete Ressourcen bereinigen.
        /// </summary>
        /// <param name="disposing">True, wenn verwaltete Ressourcen gelöscht werden sollen; andernfalls False.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            m_Issue = null;
            base.Dispose(disposing);
        }

        #region Vom Komponenten-Designer generierter Code

        /// <summary> 
        /// Erforderliche Methode für die Designerunterstützung. 
        /// Der Inhalt der Methode darf nicht mit dem Code-Editor geändert werden.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ctrlIssueListItem));
            this.frameIssue = new System.Windows.Forms.GroupBox();
            this.btAction = new System.Windows.Forms.Button();
            this.lblReason = new System.Windows.Forms.Label();
            this.imageList = new System.Windows.Forms.ImageList(this.components);
            this.picState = new System.Windows.Forms.PictureBox();
            this.frameIssue.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.picState)).BeginInit();
            this.SuspendLayout();
            // 
            // frameIssue
            // 
            this.frameIssue.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
                        | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.frameIssue.Controls.Add(this.picState);
            this.frameIssue.Controls.Add(this.btAction);
            this.frameIssue.Controls.Add(this.lblReason);
            this.frameIssue.Location = new System.Drawing.Point(3, 3);
            this.frameIssue.Name = "frameIssue";
            this.frameIssue.Size = new System.Drawing.Size(339, 82);
            this.frameIssue.TabIndex = 0;
            this.frameIssue.TabStop = false;
            this.frameIssue.Text = "groupBox1";
            // 
            // btAction
            // 
            this.btAction.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.btAction.Location = new System.Drawing.Point(74, 42);
            this.btAction.Name = "btAction";
            this.btAction.Size = new System.Drawing.Size(209, 21);
            this.btAction.TabIndex = 1;
            this.btAction.Text = "button1";
            this.btAction.UseVisualStyleBackColor = true;
            this.btAction.Click += new System.EventHandler(this.btAction_Click);
            // 
            // lblReason
            // 
            this.lblReason.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.lblReason.Location = new System.Drawing.Point(9, 22);
            this.lblReason.Name = "lblReason";
            this.lblReason.Size = new System.Drawing.Size(324, 17);
            this.lblReason.TabIndex = 0;
            this.lblReason.Text = "label1";
            // 
            // imageList
            // 
            this.imageList.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imageList.ImageStream")));
            this.imageList.TransparentColor = System.Drawing.Color.Transparent;
            this.imageList.Images.SetKeyName(0, "NODE_ISSUE.png");
            this.imageList.Images.SetKeyName(1, "NODE_CHANGED.png");
            // 
            // picState
            // 
            this.picState.Location = new System.Drawing.Point(52, 44);
            this.picState.Name = "picState";
            this.picState.Size = new System.Drawing.Size(16, 16);
            this.picState.TabIndex = 2;
            this.picState.TabStop = false;
            // 
            // ctrlIssueListItem
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.SystemColors.Control;
            this.Controls.Add(this.frameIssue);
            this.Name = "ctrlIssueListItem";
            this.Size = new System.Drawing.Size(345, 88);
            this.frameIssue.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.picState)).EndInit();
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.GroupBox frameIssue;
        private System.Windows.Forms.Button btAction;
        private System.Windows.Forms.Label lblReason;
        private System.Windows.Forms.PictureBox picState;
    }
}
