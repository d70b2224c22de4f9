namespace NorlaZo.Controls
{
    partial class ctrlFileAssignment
    {
        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        private void InitializeComponent()
        {
            this.lblCaption = new System.Windows.Forms.Label();
            this.rdAssingNothing = new System.Windows.Forms.RadioButton();
            this.rdAssignPW4 = new System.Windows.Forms.RadioButton();
            this.rdAssignPW5 = new System.Windows.Forms.RadioButton();
            this.lblExtension = new System.Windows.Forms.Label();
            this.SuspendLayout();
            // 
            // lblCaption
            // 
            this.lblCaption.Location = new System.Drawing.Point(11, 15);
            this.lblCaption.Name = "lblCaption";
            this.lblCaption.Size = new System.Drawing.Size(139, 22);
            this.lblCaption.TabIndex = 0;
            this.lblCaption.Text = "label1";
            this.lblCaption.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // rdAssingNothing
            // 
            this.rdAssingNothing.AutoSize = true;
            this.rdAssingNothing.Checked = true;
            this.rdAssingNothing.Location = new System.Drawing.Point(225, 20);
            this.rdAssingNothing.Name = "rdAssingNothing";
            this.rdAssingNothing.Size = new System.Drawing.Size(14, 13);
            this.rdAssingNothing.TabIndex = 1;
            this.rdAssingNothing.TabStop = true;
            this.rdAssingNothing.UseVisualStyleBackColor = true;
            // 
            // rdAssignPW4
            // 
            this.rdAssignPW4.AutoSize = true;
            this.rdAssignPW4.Location = new System.Drawing.Point(322, 20);
            this.rdAssignPW4.Name = "rdAssignPW4";
            this.rdAssignPW4.Size = new System.Drawing.Size(14, 13);
            this.rdAssignPW4.TabIndex = 2;
            this.rdAssignPW4.UseVisualStyleBackColor = true;
            // 
            // rdAssignPW5
            // 
            this.rdAssignPW5.AutoSize = true;
            this.rdAssignPW5.Location = new System.Drawing.Point(418, 20);
            this.rdAssignPW5.Name = "rdAssignPW5";
            this.rdAssignPW5.Size = new System.Drawing.Size(14, 13);
            this.rdAssignPW5.TabIndex = 3;
            this.rdAssignPW5.UseVisualStyleBackColor = true;
            // 
            // lblExtension
            // 
            this.lblExtension.Location = new System.Drawing.Point(156, 15);
            this.lblExtension.Name = "lblExtension";
            this.lblExtension.Size = new System.Drawing.Size(44, 22);
            this.lblExtension.TabIndex = 4;
            this.lblExtension.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // ctrlFileAssignment
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Inherit;
            this.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            this.Controls.Add(this.lblExtension);
            this.Controls.Add(this.rdAssignPW5);
            this.Controls.Add(this.rdAssignPW4);
            this.Controls.Add(this.rdAssingNothing);
            this.Controls.Add(this.lblCaption);
            this.Name = "ctrlFileAssignment";
            this.Padding = new System.Windows.Forms.Padding(5);
            this.Size = new System.Drawing.Size(495, 56);
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        private System.Windows.Forms.Label lblCaption;
        private System.Windows.Forms.RadioButton rdAssingNothing;
        private System.Windows.Forms.RadioButton rdAssignPW4;
        private System.Windows.Forms.RadioButton rdAssignPW5;
        private System.Windows.Forms.Label lblExtension;
    }
}
