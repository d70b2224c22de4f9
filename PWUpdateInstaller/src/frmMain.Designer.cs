namespace PWUpdateInstaller
{
    partial class frmMain
    {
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
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmMain));
            this.panelFile = new System.Windows.Forms.Panel();
            this.lblFilePercent = new System.Windows.Forms.Label();
            this.prgBarState = new System.Windows.Forms.ProgressBar();
            this.lblAction = new System.Windows.Forms.Label();
            this.lblZipPercent = new System.Windows.Forms.Label();
            this.lblHeadline = new System.Windows.Forms.Label();
            this.btCancel = new System.Windows.Forms.Button();
            this.timStartup = new System.Windows.Forms.Timer(this.components);
            this.panelFile.SuspendLayout();
            this.SuspendLayout();
            // 
            // panelFile
            // 
            this.panelFile.Controls.Add(this.lblFilePercent);
            this.panelFile.Controls.Add(this.prgBarState);
            this.panelFile.Controls.Add(this.lblAction);
            this.panelFile.Controls.Add(this.lblZipPercent);
            this.panelFile.Controls.Add(this.lblHeadline);
            this.panelFile.Dock = System.Windows.Forms.DockStyle.Top;
            this.panelFile.Location = new System.Drawing.Point(0, 0);
            this.panelFile.Name = "panelFile";
            this.panelFile.Size = new System.Drawing.Size(607, 88);
            this.panelFile.TabIndex = 3;
            // 
            // lblFilePercent
            // 
            this.lblFilePercent.Location = new System.Drawing.Point(544, 66);
            this.lblFilePercent.Name = "lblFilePercent";
            this.lblFilePercent.Size = new System.Drawing.Size(59, 19);
            this.lblFilePercent.TabIndex = 14;
            this.lblFilePercent.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // prgBarState
            // 
            this.prgBarState.Location = new System.Drawing.Point(5, 66);
            this.prgBarState.MarqueeAnimationSpeed = 0;
            this.prgBarState.Name = "prgBarState";
            this.prgBarState.Size = new System.Drawing.Size(534, 19);
            this.prgBarState.Step = 1;
            this.prgBarState.TabIndex = 13;
            // 
            // lblAction
            // 
            this.lblAction.Location = new System.Drawing.Point(3, 44);
            this.lblAction.Name = "lblAction";
            this.lblAction.Size = new System.Drawing.Size(597, 19);
            this.lblAction.TabIndex = 12;
            this.lblAction.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // lblZipPercent
            // 
            this.lblZipPercent.Location = new System.Drawing.Point(545, 99);
            this.lblZipPercent.Name = "lblZipPercent";
            this.lblZipPercent.Size = new System.Drawing.Size(59, 19);
            this.lblZipPercent.TabIndex = 10;
            this.lblZipPercent.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // lblHeadline
            // 
            this.lblHeadline.Location = new System.Drawing.Point(3, 9);
            this.lblHeadline.Name = "lblHeadline";
            this.lblHeadline.Size = new System.Drawing.Size(597, 19);
            this.lblHeadline.TabIndex = 3;
            this.lblHeadline.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // btCancel
            // 
            this.btCancel.Location = new System.Drawing.Point(515, 96);
            this.btCancel.Name = "btCancel";
            this.btCancel.Size = new System.Drawing.Size(88, 25);
            this.btCancel.TabIndex = 4;
            this.btCancel.Text = "&Abbruch";
            this.btCancel.UseVisualStyleBackColor = true;
            this.btCancel.Click += new System.EventHandler(this.btCancel_Click);
            // 
            // timStartup
            // 
            this.timStartup.Interval = 1;
            // 
            // frmMain
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(607, 129);
            this.ControlBox = false;
            this.Controls.Add(this.btCancel);
            this.Controls.Add(this.panelFile);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "frmMain";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "QuaneVel Updater";
            this.panelFile.ResumeLayout(false);
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.Panel panelFile;
        private System.Windows.Forms.Label lblFilePercent;
        private System.Windows.Forms.ProgressBar prgBarState;
        private System.Windows.Forms.Label lblAction;
        private System.Windows.Forms.Label lblZipPercent;
        private System.Windows.Forms.Label lblHeadline;
        private System.Windows.Forms.Button btCancel;
        private System.Windows.Forms.Timer timStartup;
    }
}
