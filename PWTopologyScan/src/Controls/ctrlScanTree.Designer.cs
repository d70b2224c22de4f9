namespace PWTopologyScan.Controls 
{
    partial class ctrlScanTree
    {
        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        private System.Windows.Forms.GroupBox frameScanTree;
        private System.Windows.Forms.ToolTip toolTip;
        private C1.Win.C1FlexGrid.C1FlexGrid gridData;
        private System.Windows.Forms.ImageList imglstData;
        private System.Windows.Forms.ImageList imglstScanState;

        /// <summary>
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
      this.components = new System.ComponentModel.Container();
      System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ctrlScanTree));
      this.frameScanTree = new System.Windows.Forms.GroupBox();
      this.gridData = new C1.Win.C1FlexGrid.C1FlexGrid();
      this.toolTip = new System.Windows.Forms.ToolTip(this.components);
      this.imglstData = new System.Windows.Forms.ImageList(this.components);
      this.imglstScanState = new System.Windows.Forms.ImageList(this.components);
      this.frameScanTree.SuspendLayout();
      ((System.ComponentModel.ISupportInitialize)(this.gridData)).BeginInit();
      this.SuspendLayout();
      // 
      // frameScanTree
      // 
      this.frameScanTree.Controls.Add(this.gridData);
      this.frameScanTree.Dock = System.Windows.Forms.DockStyle.Fill;
      this.frameScanTree.Location = new System.Drawing.Point(0, 0);
      this.frameScanTree.Name = "frameScanTree";
      this.frameScanTree.Size = new System.Drawing.Size(416, 484);
      this.frameScanTree.TabIndex = 0;
      this.frameScanTree.TabStop = false;
      this.frameScanTree.Text = "Scan Tree";
      // 
      // gridData
      // 
      this.gridData.AllowDragging = C1.Win.C1FlexGrid.AllowDraggingEnum.None;
      this.gridData.AllowEditing = false;
      this.gridData.AllowSorting = C1.Win.C1FlexGrid.AllowSortingEnum.None;
      this.gridData.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
      this.gridData.ColumnInfo = resources.GetString("gridData.ColumnInfo");
      this.gridData.DropMode = C1.Win.C1FlexGrid.DropModeEnum.Manual;
      this.gridData.ExtendLastCol = true;
      this.gridData.FocusRect = C1.Win.C1FlexGrid.FocusRectEnum.None;
      this.gridData.Location = new System.Drawing.Point(6, 19);
      this.gridData.Name = "gridData";
      this.gridData.Rows.Count = 1;
      this.gridData.Rows.DefaultSize = 17;
      this.gridData.SelectionMode = C1.Win.C1FlexGrid.SelectionModeEnum.Row;
      this.gridData.Size = new System.Drawing.Size(404, 459);
      this.gridData.StyleInfo = resources.GetString("gridData.StyleInfo");
      this.gridData.TabIndex = 4;
      this.gridData.Tree.Column = 0;
      this.gridData.Tree.LineColor = System.Drawing.Color.FromArgb(((int)(((byte)(128)))), ((int)(((byte)(128)))), ((int)(((byte)(128)))));
      this.gridData.Tree.NodeImageCollapsed = ((System.Drawing.Image)(resources.GetObject("gridData.Tree.NodeImageCollapsed")));
      this.gridData.Tree.NodeImageExpanded = ((System.Drawing.Image)(resources.GetObject("gridData.Tree.NodeImageExpanded")));
      this.gridData.Tree.Style = C1.Win.C1FlexGrid.TreeStyleFlags.SimpleLeaf;
      this.gridData.RowColChange += new System.EventHandler(this.gridData_RowColChange);
      this.gridData.MouseDown += new System.Windows.Forms.MouseEventHandler(this.gridData_MouseDown);
      // 
      // imglstData
      // 
      this.imglstData.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imglstData.ImageStream")));
      this.imglstData.TransparentColor = System.Drawing.Color.Transparent;
      this.imglstData.Images.SetKeyName(0, "");
      this.imglstData.Images.SetKeyName(1, "");
      this.imglstData.Images.SetKeyName(2, "");
      this.imglstData.Images.SetKeyName(3, "");
      this.imglstData.Images.SetKeyName(4, "");
      this.imglstData.Images.SetKeyName(5, "");
      this.imglstData.Images.SetKeyName(6, "");
      this.imglstData.Images.SetKeyName(7, "");
      this.imglstData.Images.SetKeyName(8, "");
      this.imglstData.Images.SetKeyName(9, "");
      // 
      // imglstScanState
      // 
      this.imglstScanState.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imglstScanState.ImageStream")));
      this.imglstScanState.TransparentColor = System.Drawing.Color.Transparent;
      this.imglstScanState.Images.SetKeyName(0, "NODE_SCANNED.png");
      this.imglstScanState.Images.SetKeyName(1, "NODE_ISSUE.png");
      this.imglstScanState.Images.SetKeyName(2, "NODE_CHANGED.png");
      this.imglstScanState.Images.SetKeyName(3, "NODE_NOTSCANNED.png");
      this.imglstScanState.Images.SetKeyName(4, "NODE_SCANACTIVE.png");
      this.imglstScanState.Images.SetKeyName(5, "NODE_SCANACTIVE1.png");
      this.imglstScanState.Images.SetKeyName(6, "NODE_SCANACTIVE2.png");
      this.imglstScanState.Images.SetKeyName(7, "NODE_SCANACTIVE3.png");
      // 
      // ctrlScanTree
      // 
      this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
      this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
      this.Controls.Add(this.frameScanTree);
      this.Name = "ctrlScanTree";
      this.Size = new System.Drawing.Size(416, 484);
      this.frameScanTree.ResumeLayout(false);
      ((System.ComponentModel.ISupportInitialize)(this.gridData)).EndInit();
      this.ResumeLayout(false);

        }
    }
}
