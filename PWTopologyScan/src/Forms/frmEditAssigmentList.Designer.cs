namespace PWTopologyScan.Forms
{
    partial class frmEditAssigmentList
    {
        private System.ComponentModel.IContainer components = null;

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmEditAssigmentList));
            this.panelButtonsBottom = new System.Windows.Forms.Panel();
            this.btOk = new PWUtil5.ButtonLibrary.CommandButton();
            this.splitContainer = new System.Windows.Forms.SplitContainer();
            this.gridData = new C1.Win.C1FlexGrid.C1FlexGrid();
            this.panelButtonsTop = new System.Windows.Forms.Panel();
            this.btDelete = new System.Windows.Forms.Button();
            this.gridSemantic = new C1.Win.C1FlexGrid.C1FlexGrid();
            this.imgLstSemantic = new System.Windows.Forms.ImageList(this.components);
            this.panelButtonsBottom.SuspendLayout();
            this.splitContainer.Panel1.SuspendLayout();
            this.splitContainer.Panel2.SuspendLayout();
            this.splitContainer.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.gridData)).BeginInit();
            this.panelButtonsTop.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.gridSemantic)).BeginInit();
            this.SuspendLayout();
            // 
            // panelButtonsBottom
            // 
            this.panelButtonsBottom.Controls.Add(this.btOk);
            this.panelButtonsBottom.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.panelButtonsBottom.Location = new System.Drawing.Point(0, 233);
            this.panelButtonsBottom.Name = "panelButtonsBottom";
            this.panelButtonsBottom.Size = new System.Drawing.Size(495, 33);
            this.panelButtonsBottom.TabIndex = 8;
            // 
            // btOk
            // 
            this.btOk.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.btOk.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btOk.Location = new System.Drawing.Point(369, 6);
            this.btOk.Name = "btOk";
            this.btOk.Size = new System.Drawing.Size(123, 22);
            this.btOk.TabIndex = 2;
            this.btOk.Text = "&Close";
            this.btOk.UseVisualStyleBackColor = true;
            // 
            // splitContainer
            // 
            this.splitContainer.Dock = System.Windows.Forms.DockStyle.Fill;
            this.splitContainer.Location = new System.Drawing.Point(0, 0);
            this.splitContainer.Name = "splitContainer";
            this.splitContainer.Orientation = System.Windows.Forms.Orientation.Horizontal;
            // 
            // splitContainer.Panel1
            // 
            this.splitContainer.Panel1.Controls.Add(this.gridData);
            this.splitContainer.Panel1.Controls.Add(this.panelButtonsTop);
            // 
            // splitContainer.Panel2
            // 
            this.splitContainer.Panel2.Controls.Add(this.gridSemantic);
            this.splitContainer.Panel2.Controls.Add(this.panelButtonsBottom);
            this.splitContainer.Size = new System.Drawing.Size(495, 513);
            this.splitContainer.SplitterDistance = 243;
            this.splitContainer.TabIndex = 2;
            // 
            // gridData
            // 
            this.gridData.AllowDragging = C1.Win.C1FlexGrid.AllowDraggingEnum.None;
            this.gridData.AllowEditing = false;
            this.gridData.ColumnInfo = resources.GetString("gridData.ColumnInfo");
            this.gridData.Dock = System.Windows.Forms.DockStyle.Fill;
            this.gridData.DropMode = C1.Win.C1FlexGrid.DropModeEnum.Manual;
            this.gridData.ExtendLastCol = true;
            this.gridData.FocusRect = C1.Win.C1FlexGrid.FocusRectEnum.None;
            this.gridData.Location = new System.Drawing.Point(0, 0);
            this.gridData.Name = "gridData";
            this.gridData.Rows.Count = 1;
            this.gridData.Rows.DefaultSize = 17;
            this.gridData.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.Row;
            this.gridData.Size = new System.Drawing.Size(495, 210);
            this.gridData.StyleInfo = resources.GetString("gridData.StyleInfo");
            this.gridData.TabIndex = 5;
            this.gridData.Tree.Column = 0;
            this.gridData.Tree.LineColor = System.Drawing.Color.FromArgb(((int)(((byte)(128)))), ((int)(((byte)(128)))), ((int)(((byte)(128)))));
            this.gridData.Tree.NodeImageCollapsed = ((System.Drawing.Image)(resources.GetObject("gridData.Tree.NodeImageCollapsed")));
            this.gridData.Tree.NodeImageExpanded = ((System.Drawing.Image)(resources.GetObject("gridData.Tree.NodeImageExpanded")));
            this.gridData.Tree.Style = C1.Win.C1FlexGrid.TreeStyleFlags.CompleteLeaf;
            this.gridData.RowColChange += new System.EventHandler(this.gridData_RowColChange);
            // 
            // panelButtonsTop
            // 
            this.panelButtonsTop.Controls.Add(this.btDelete);
            this.panelButtonsTop.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.panelButtonsTop.Location = new System.Drawing.Point(0, 210);
            this.panelButtonsTop.Name = "panelButtonsTop";
            this.panelButtonsTop.Size = new System.Drawing.Size(495, 33);
            this.panelButtonsTop.TabIndex = 6;
            // 
            // btDelete
            // 
            this.btDelete.Enabled = false;
            this.btDelete.Location = new System.Drawing.Point(369, 6);
            this.btDelete.Name = "btDelete";
            this.btDelete.Size = new System.Drawing.Size(123, 22);
            this.btDelete.TabIndex = 0;
            this.btDelete.Text = "Delete device type";
            this.btDelete.UseVisualStyleBackColor = true;
            this.btDelete.Click += new System.EventHandler(this.btDelete_Click);
            // 
            // gridSemantic
            // 
            this.gridSemantic.AllowDragging = C1.Win.C1FlexGrid.AllowDraggingEnum.None;
            this.gridSemantic.AllowEditing = false;
            this.gridSemantic.ColumnInfo = resources.GetString("gridSemantic.ColumnInfo");
            this.gridSemantic.Dock = System.Windows.Forms.DockStyle.Fill;
            this.gridSemantic.DropMode = C1.Win.C1FlexGrid.DropModeEnum.Manual;
            this.gridSemantic.ExtendLastCol = true;
            this.gridSemantic.FocusRect = C1.Win.C1FlexGrid.FocusRectEnum.None;
            this.gridSemantic.Location = new System.Drawing.Point(0, 0);
            this.gridSemantic.Name = "gridSemantic";
            this.gridSemantic.Rows.Count = 1;
            this.gridSemantic.Rows.DefaultSize = 17;
            this.gridSemantic.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.Row;
            this.gridSemantic.Size = new System.Drawing.Size(495, 233);
            this.gridSemantic.StyleInfo = resources.GetString("gridSemantic.StyleInfo");
            this.gridSemantic.TabIndex = 7;
            this.gridSemantic.Tree.Column = 0;
            this.gridSemantic.Tree.LineColor = System.Drawing.Color.FromArgb(((int)(((byte)(128)))), ((int)(((byte)(128)))), ((int)(((byte)(128)))));
            this.gridSemantic.Tree.NodeImageCollapsed = ((System.Drawing.Image)(resources.GetObject("gridSemantic.Tree.NodeImageCollapsed")));
            this.gridSemantic.Tree.NodeImageExpanded = ((System.Drawing.Image)(resources.GetObject("gridSemantic.Tree.NodeImageExpanded")));
            this.gridSemantic.Tree.Style = C1.Win.C1FlexGrid.TreeStyleFlags.CompleteLeaf;
            // 
            // imgLstSemantic
            // 
            this.imgLstSemantic.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imgLstSemantic.ImageStream")));
            this.imgLstSemantic.TransparentColor = System.Drawing.Color.Transparent;
            this.imgLstSemantic.Images.SetKeyName(0, "SEMANTIC_INFO.png");
            this.imgLstSemantic.Images.SetKeyName(1, "SEMANTIC_NOMATCH.png");
            this.imgLstSemantic.Images.SetKeyName(2, "SEMANTIC_MATCH.png");
            this.imgLstSemantic.Images.SetKeyName(3, "SEMANTIC_NOTAPPLICABLE.png");
            this.imgLstSemantic.Images.SetKeyName(4, "SEMANTIC_NOTAVAILBLE.png");
            // 
            // frmEditAssigmentList
            // 
            this.AcceptButton = this.btOk;
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.AutoSize = true;
            this.CancelButton = this.btOk;
            this.ClientSize = new System.Drawing.Size(495, 513);
            this.ControlBox = false;
            this.Controls.Add(this.splitContainer);
            this.Name = "frmEditAssigmentList";
            this.ShowIcon = false;
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "Edit Assignment list";
            this.panelButtonsBottom.ResumeLayout(false);
            this.splitContainer.Panel1.ResumeLayout(false);
            this.splitContainer.Panel2.ResumeLayout(false);
            this.splitContainer.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.gridData)).EndInit();
            this.panelButtonsTop.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.gridSemantic)).EndInit();
            this.ResumeLayout(false);
        }

        private System.Windows.Forms.Panel panelButtonsBottom;
        private PWUtil5.ButtonLibrary.CommandButton btOk;
        private System.Windows.Forms.SplitContainer splitContainer;
        private C1.Win.C1FlexGrid.C1FlexGrid gridData;
        private System.Windows.Forms.Panel panelButtonsTop;
        private System.Windows.Forms.Button btDelete;
        private C1.Win.C1FlexGrid.C1FlexGrid gridSemantic;
        private System.Windows.Forms.ImageList imgLstSemantic;
    }
}
