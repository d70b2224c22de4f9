namespace PWTopologyScan.Controls.Issues
{
    partial class ctrlIssueList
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
            this.SuspendLayout();

            // 
            // panelUI
            // 
            this.panelUI.AutoScroll = true;
            this.panelUI.Dock = System.Windows.Forms.DockStyle.Fill;
            this.panelUI.Location = new System.Drawing.Point(0, 36);
            this.panelUI.Name = "panelUI";
            this.panelUI.Size = new System.Drawing.Size(345, 240);
            this.panelUI.TabIndex = 1;
            // 
            // ctrlIssueList
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.SystemColors.Control;
            this.Controls.Add(this.panelUI);
            this.Name = "ctrlIssueList";
            this.Size = new System.Drawing.Size(345, 276);
            this.Controls.SetChildIndex(this.panelUI, 0);
            this.ResumeLayout(false);
        }

        #endregion

        private System.Windows.Forms.Panel panelUI;
    }
}
