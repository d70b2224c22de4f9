namespace PWTopologyScan
{
    partial class ctrlTopologyScan
    {
        private System.ComponentModel.IContainer components = null;

        #region "Component Designer generated code"

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ctrlTopologyScan));
            this.ToolTip = new System.Windows.Forms.ToolTip(this.components);
            this.btNextIssue = new System.Windows.Forms.Button();
            this.btStart = new System.Windows.Forms.Button();
            this.btPause = new System.Windows.Forms.Button();
            this.splitContainer = new System.Windows.Forms.SplitContainer();
            this.panelBottom = new System.Windows.Forms.Panel();
            this.buttonBar = new PWUtil5.ButtonLibrary.ButtonBar();
            this.btClose = new PWUtil5.ButtonLibrary.CommandButton();
            this.btSettings = new PWUtil5.ButtonLibrary.CommandButton();
            this.lblSep = new System.Windows.Forms.Label();
            this.panelBottomLeft = new System.Windows.Forms.Panel();
            this.panelActionArea = new System.Windows.Forms.Panel();
            this.slidError = new Crownwood.DotNetMagic.Controls.SlidingTitleBar();
            this.ctrlScanTree = new PWTopologyScan.Controls.ctrlScanTree();
            this.ctrlScanPath = new PWTopologyScan.Controls.ctrlScanPath();
            this.splitContainer.Panel1.SuspendLayout();
            this.splitContainer.Panel2.SuspendLayout();
            this.splitContainer.SuspendLayout();
            this.panelBottom.SuspendLayout();
            this.buttonBar.SuspendLayout();
            this.panelBottomLeft.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.slidError)).BeginInit();
            this.SuspendLayout();
            //
            // btNextIssue
            //
            this.btNextIssue.Enabled = false;
            this.btNextIssue.Image = ((System.Drawing.Image)(resources.GetObject("btNextIssue.Image")));
            this.btNextIssue.Location = new System.Drawing.Point(32, 5);
            this.btNextIssue.Name = "btNextIssue";
            this.btNextIssue.Size = new System.Drawing.Size(40, 22);
            this.btNextIssue.TabIndex = 3;
            this.ToolTip.SetToolTip(this.btNextIssue, "Next Issue");
            this.btNextIssue.UseVisualStyleBackColor = true;
            this.btNextIssue.Click += new System.EventHandler(this.btNextIssue_Click);
            //
            // btStart
            //
            this.btStart.Image = ((System.Drawing.Image)(resources.GetObject("btStart.Image")));
            this.btStart.Location = new System.Drawing.Point(4, 5);
            this.btStart.Name = "btStart";
            this.btStart.Size = new System.Drawing.Size(22, 22);
            this.btStart.TabIndex = 4;
            this.ToolTip.SetToolTip(this.btStart, "Start Scan");
            this.btStart.UseVisualStyleBackColor = true;
            this.btStart.Click += new System.EventHandler(this.btStart_Click);
            //
            // btPause
            //
            this.btPause.Image = ((System.Drawing.Image)(resources.GetObject("btPause.Image")));
            this.btPause.Location = new System.Drawing.Point(4, 5);
            this.btPause.Name = "btPause";
            this.btPause.Size = new System.Drawing.Size(22, 22);
            this.btPause.TabIndex = 2;
            this.ToolTip.SetToolTip(this.btPause, "Pause scan");
            this.btPause.UseVisualStyleBackColor = true;
            this.btPause.Visible = false;
            this.btPause.Click += new System.EventHandler(this.btPause_Click);
            //
            // splitContainer
            //
            this.splitContainer.Dock = System.Windows.Forms.DockStyle.Fill;
            this.splitContainer.FixedPanel = System.Windows.Forms.FixedPanel.Panel1;
            this.splitContainer.Location = new System.Drawing.Point(0, 0);
            this.splitContainer.Name = "splitContainer";
            this.splitContainer.Panel1.AutoScroll = true;
            this.splitContainer.Panel1.AutoScrollMinSize = new System.Drawing.Size(200, 300);
            this.splitContainer.Panel1.Controls.Add(this.ctrlScanTree);
            this.splitContainer.Panel1.Controls.Add(this.ctrlScanPath);
            this.splitContainer.Panel1.Controls.Add(this.panelBottom);
            this.splitContainer.Panel2.Controls.Add(this.panelActionArea);
            this.splitContainer.Panel2.Controls.Add(this.slidError);
            this.splitContainer.Size = new System.Drawing.Size(589, 491);
            this.splitContainer.SplitterDistance = 287;
            this.splitContainer.TabIndex = 0;
            //
            // panelBottom
            //
            this.panelBottom.Controls.Add(this.buttonBar);
            this.panelBottom.Controls.Add(this.panelBottomLeft);
            this.panelBottom.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.panelBottom.Location = new System.Drawing.Point(0, 458);
            this.panelBottom.Name = "panelBottom";
            this.panelBottom.Size = new System.Drawing.Size(287, 33);
            this.panelBottom.TabIndex = 3;
            //
            // buttonBar
            //
            this.buttonBar.Controls.Add(this.btClose);
            this.buttonBar.Controls.Add(this.btSettings);
            this.buttonBar.Controls.Add(this.lblSep);
            this.buttonBar.Dock = System.Windows.Forms.DockStyle.Fill;
            this.buttonBar.Location = new System.Drawing.Point(80, 0);
            this.buttonBar.Name = "buttonBar";
            this.buttonBar.Size = new System.Drawing.Size(207, 33);
            this.buttonBar.TabIndex = 2;
            this.buttonBar.Text = "buttonBar";
            this.buttonBar.UseMaxLeftOffset = false;
            //
            // btClose
            //
            this.btClose.Location = new System.Drawing.Point(0, 5);
            this.btClose.Name = "btClose";
            this.btClose.Size = new System.Drawing.Size(77, 22);
            this.btClose.TabIndex = 2;
            this.btClose.Text = "&Close";
            this.btClose.UseVisualStyleBackColor = true;
            this.btClose.Click += new System.EventHandler(this.btClose_Click);
            //
            // btSettings
            //
            this.btSettings.Location = new System.Drawing.Point(117, 5);
            this.btSettings.Name = "btSettings";
            this.btSettings.Size = new System.Drawing.Size(87, 22);
            this.btSettings.TabIndex = 4;
            this.btSettings.Text = "&Settings";
            this.btSettings.UseVisualStyleBackColor = true;
            this.btSettings.Click += new System.EventHandler(this.btSettings_Click);
            //
            // lblSep
            //
            this.lblSep.Location = new System.Drawing.Point(73, 9);
            this.lblSep.Name = "lblSep";
            this.lblSep.Size = new System.Drawing.Size(38, 18);
            this.lblSep.TabIndex = 3;
            this.lblSep.Tag = "NOLANG";
            //
            // panelBottomLeft
            //
            this.panelBottomLeft.Controls.Add(this.btNextIssue);
            this.panelBottomLeft.Controls.Add(this.btStart);
            this.panelBottomLeft.Controls.Add(this.btPause);
            this.panelBottomLeft.Dock = System.Windows.Forms.DockStyle.Left;
            this.panelBottomLeft.Location = new System.Drawing.Point(0, 0);
            this.panelBottomLeft.Name = "panelBottomLeft";
            this.panelBottomLeft.Size = new System.Drawing.Size(80, 33);
            this.panelBottomLeft.TabIndex = 3;
            //
            // panelActionArea
            //
            this.panelActionArea.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            this.panelActionArea.Dock = System.Windows.Forms.DockStyle.Fill;
            this.panelActionArea.Location = new System.Drawing.Point(0, 0);
            this.panelActionArea.Name = "panelActionArea";
            this.panelActionArea.Size = new System.Drawing.Size(298, 463);
            this.panelActionArea.TabIndex = 0;
            //
            // slidError
            //
            this.slidError.Arrows = true;
            this.slidError.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.slidError.Location = new System.Drawing.Point(0, 463);
            this.slidError.MouseOverColor = System.Drawing.Color.Empty;
            this.slidError.Name = "slidError";
            this.slidError.Panel.BackColor = System.Drawing.SystemColors.ControlLight;
            this.slidError.Panel.Location = new System.Drawing.Point(0, 0);
            this.slidError.Panel.Name = "";
            this.slidError.Panel.Size = new System.Drawing.Size(296, 100);
            this.slidError.Panel.TabIndex = 1;
            this.slidError.Panel.Visible = false;
            this.slidError.Size = new System.Drawing.Size(298, 28);
            this.slidError.SlideOnHover = false;
            this.slidError.TabIndex = 3;
            this.slidError.Text = "Error Log";
            this.slidError.TitleFont = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            //
            // ctrlScanTree
            //
            this.ctrlScanTree.Dock = System.Windows.Forms.DockStyle.Fill;
            this.ctrlScanTree.Location = new System.Drawing.Point(0, 46);
            this.ctrlScanTree.Name = "ctrlScanTree";
            this.ctrlScanTree.Size = new System.Drawing.Size(287, 412);
            this.ctrlScanTree.TabIndex = 2;
            //
            // ctrlScanPath
            //
            this.ctrlScanPath.Dock = System.Windows.Forms.DockStyle.Top;
            this.ctrlScanPath.Location = new System.Drawing.Point(0, 0);
            this.ctrlScanPath.Name = "ctrlScanPath";
            this.ctrlScanPath.Size = new System.Drawing.Size(287, 46);
            this.ctrlScanPath.TabIndex = 0;
            //
            // ctrlTopologyScan
            //
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.Controls.Add(this.splitContainer);
            this.Name = "ctrlTopologyScan";
            this.Size = new System.Drawing.Size(589, 491);
            this.splitContainer.Panel1.ResumeLayout(false);
            this.splitContainer.Panel2.ResumeLayout(false);
            this.splitContainer.ResumeLayout(false);
            this.panelBottom.ResumeLayout(false);
            this.buttonBar.ResumeLayout(false);
            this.panelBottomLeft.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.slidError)).EndInit();
            this.ResumeLayout(false);
        }

        #endregion

        private System.Windows.Forms.SplitContainer splitContainer;
        private PWTopologyScan.Controls.ctrlScanPath ctrlScanPath;
        private System.Windows.Forms.ToolTip ToolTip;
        private PWTopologyScan.Controls.ctrlScanTree ctrlScanTree;
        private System.Windows.Forms.Panel panelActionArea;
        private System.Windows.Forms.Panel panelBottom;
        private PWUtil5.ButtonLibrary.ButtonBar buttonBar;
        private PWUtil5.ButtonLibrary.CommandButton btClose;
        private PWUtil5.ButtonLibrary.CommandButton btSettings;
        internal System.Windows.Forms.Label lblSep;
        private System.Windows.Forms.Panel panelBottomLeft;
        private System.Windows.Forms.Button btStart;
        private System.Windows.Forms.Button btPause;
        private System.Windows.Forms.Button btNextIssue;
        private Crownwood.DotNetMagic.Controls.SlidingTitleBar slidError;
    }
}
