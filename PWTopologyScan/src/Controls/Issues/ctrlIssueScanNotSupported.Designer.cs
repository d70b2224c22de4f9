namespace PWTopologyScan.Controls.Issues
{
	partial class ctrlIssueScanNotSupported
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
			this.btApply = new PWUtil5.ButtonLibrary.CommandButton();
			this.panelUI.SuspendLayout();
			this.panelButtonsBottom.SuspendLayout();
			this.SuspendLayout();
			// 
			// panelUI
			// 
			this.panelUI.Controls.Add(this.lblExplain);
			this.panelUI.Controls.Add(this.panelButtonsBottom);
			this.panelUI.Dock = System.Windows.Forms.DockStyle.Fill;
			this.panelUI.Location = new System.Drawing.Point(0, 0);
			this.panelUI.Name = "panelUI";
			this.panelUI.Size = new System.Drawing.Size(345, 276);
			this.panelUI.TabIndex = 1;
			// 
			// lblExplain
			// 
			this.lblExplain.Dock = System.Windows.Forms.DockStyle.Fill;
			this.lblExplain.Location = new System.Drawing.Point(0, 0);
			this.lblExplain.Name = "lblExplain";
			this.lblExplain.Size = new System.Drawing.Size(345, 243);
			this.lblExplain.TabIndex = 0;
			this.lblExplain.Text = "The selected channel does not support scanning.";
			this.lblExplain.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
			// 
			// panelButtonsBottom
			// 
			this.panelButtonsBottom.Controls.Add(this.btApply);
			this.panelButtonsBottom.Dock = System.Windows.Forms.DockStyle.Bottom;
			this.panelButtonsBottom.Location = new System.Drawing.Point(0, 243);
			this.panelButtonsBottom.Name = "panelButtonsBottom";
			this.panelButtonsBottom.Size = new System.Drawing.Size(345, 33);
			this.panelButtonsBottom.TabIndex = 13;
			// 
			// btApply
			// 
			this.btApply.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
			this.btApply.Location = new System.Drawing.Point(269, 6);
			this.btApply.Name = "btApply";
			this.btApply.Size = new System.Drawing.Size(73, 22);
			this.btApply.TabIndex = 2;
			this.btApply.Text = "&Done";
			this.btApply.UseVisualStyleBackColor = true;
			this.btApply.Click += new System.EventHandler(this.btApply_Click);
			// 
			// ctrlIssueScanNotSupported
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.BackColor = System.Drawing.SystemColors.Control;
			this.Controls.Add(this.panelUI);
			this.Name = "ctrlIssueScanNotSupported";
			this.Size = new System.Drawing.Size(345, 276);
			this.Controls.SetChildIndex(this.panelUI, 0);
			this.panelUI.ResumeLayout(false);
			this.panelButtonsBottom.ResumeLayout(false);
			this.ResumeLayout(false);

		}

		#endregion
		private System.Windows.Forms.Panel panelUI;
		private System.Windows.Forms.Panel panelButtonsBottom;
		private System.Windows.Forms.Label lblExplain;
		private PWUtil5.ButtonLibrary.CommandButton btApply;
	}
}
