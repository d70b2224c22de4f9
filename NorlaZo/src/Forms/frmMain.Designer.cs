namespace NorlaZo.Forms;

partial class frmMain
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
        System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmMain));
        this.panel1 = new System.Windows.Forms.Panel();
        this.lblPW5 = new System.Windows.Forms.Label();
        this.lblPW4 = new System.Windows.Forms.Label();
        this.label2 = new System.Windows.Forms.Label();
        this.label1 = new System.Windows.Forms.Label();
        this.ctrlFileAssignPW5 = new NorlaZo.Controls.ctrlFileAssignment();
        this.ctrlFileAssignTP5 = new NorlaZo.Controls.ctrlFileAssignment();
        this.ctrlFileAssignTPW = new NorlaZo.Controls.ctrlFileAssignment();
        this.ctrlFileAssignPW4 = new NorlaZo.Controls.ctrlFileAssignment();
        this.label3 = new System.Windows.Forms.Label();
        this.panel1.SuspendLayout();
        this.SuspendLayout();
        // 
        // panel1
        // 
        this.panel1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
        this.panel1.Controls.Add(this.lblPW5);
        this.panel1.Controls.Add(this.lblPW4);
        this.panel1.Controls.Add(this.label2);
        this.panel1.Controls.Add(this.label1);
        this.panel1.Location = new System.Drawing.Point(9, 43);
        this.panel1.Name = "panel1";
        this.panel1.Size = new System.Drawing.Size(486, 56);
        this.panel1.TabIndex = 1;
        // 
        // lblPW5
        // 
        this.lblPW5.Location = new System.Drawing.Point(377, 11);
        this.lblPW5.Name = "lblPW5";
        this.lblPW5.Size = new System.Drawing.Size(88, 29);
        this.lblPW5.TabIndex = 3;
        this.lblPW5.Text = "QuaneVel 5.x";
        this.lblPW5.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
        // 
        // lblPW4
        // 
        this.lblPW4.Location = new System.Drawing.Point(283, 11);
        this.lblPW4.Name = "lblPW4";
        this.lblPW4.Size = new System.Drawing.Size(88, 29);
        this.lblPW4.TabIndex = 2;
        this.lblPW4.Text = "QuaneVel 4.x";
        this.lblPW4.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
        // 
        // label2
        // 
        this.label2.Location = new System.Drawing.Point(189, 11);
        this.label2.Name = "label2";
        this.label2.Size = new System.Drawing.Size(88, 29);
        this.label2.TabIndex = 1;
        this.label2.Text = "not assigned";
        this.label2.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
        // 
        // label1
        // 
        this.label1.Location = new System.Drawing.Point(16, 11);
        this.label1.Name = "label1";
        this.label1.Size = new System.Drawing.Size(126, 29);
        this.label1.TabIndex = 0;
        this.label1.Text = "File Extension";
        this.label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
        // 
        // ctrlFileAssignPW5
        // 
        this.ctrlFileAssignPW5.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
        this.ctrlFileAssignPW5.Extension = NorlaZo.Controls.enumPWExtension.PW5;
        this.ctrlFileAssignPW5.Location = new System.Drawing.Point(10, 229);
        this.ctrlFileAssignPW5.Name = "ctrlFileAssignPW5";
        this.ctrlFileAssignPW5.Padding = new System.Windows.Forms.Padding(5);
        this.ctrlFileAssignPW5.Size = new System.Drawing.Size(485, 56);
        this.ctrlFileAssignPW5.TabIndex = 4;
        this.ctrlFileAssignPW5.Text = "QuaneVel 5.x Projectfile";
        // 
        // ctrlFileAssignTP5
        // 
        this.ctrlFileAssignTP5.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
        this.ctrlFileAssignTP5.Extension = NorlaZo.Controls.enumPWExtension.TP5;
        this.ctrlFileAssignTP5.Location = new System.Drawing.Point(10, 291);
        this.ctrlFileAssignTP5.Name = "ctrlFileAssignTP5";
        this.ctrlFileAssignTP5.Padding = new System.Windows.Forms.Padding(5);
        this.ctrlFileAssignTP5.Size = new System.Drawing.Size(485, 56);
        this.ctrlFileAssignTP5.TabIndex = 3;
        this.ctrlFileAssignTP5.Text = "QuaneVel 5.x Templatefile";
        // 
        // ctrlFileAssignTPW
        // 
        this.ctrlFileAssignTPW.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
        this.ctrlFileAssignTPW.Extension = NorlaZo.Controls.enumPWExtension.TPW;
        this.ctrlFileAssignTPW.Location = new System.Drawing.Point(10, 167);
        this.ctrlFileAssignTPW.Name = "ctrlFileAssignTPW";
        this.ctrlFileAssignTPW.Padding = new System.Windows.Forms.Padding(5);
        this.ctrlFileAssignTPW.PW5Needed = false;
        this.ctrlFileAssignTPW.Size = new System.Drawing.Size(485, 56);
        this.ctrlFileAssignTPW.TabIndex = 2;
        this.ctrlFileAssignTPW.Text = "QuaneVel 4.x Templatefile";
        // 
        // ctrlFileAssignPW4
        // 
        this.ctrlFileAssignPW4.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
        this.ctrlFileAssignPW4.Location = new System.Drawing.Point(10, 105);
        this.ctrlFileAssignPW4.Name = "ctrlFileAssignPW4";
        this.ctrlFileAssignPW4.Padding = new System.Windows.Forms.Padding(5);
        this.ctrlFileAssignPW4.PW5Needed = false;
        this.ctrlFileAssignPW4.Size = new System.Drawing.Size(485, 56);
        this.ctrlFileAssignPW4.TabIndex = 0;
        this.ctrlFileAssignPW4.Text = "QuaneVel 4.x Projectfile";
        // 
        // label3
        // 
        this.label3.Location = new System.Drawing.Point(9, 1);
        this.label3.Name = "label3";
        this.label3.Size = new System.Drawing.Size(485, 39);
        this.label3.TabIndex = 5;
        this.label3.Text = "Use the below options to link QuaneVel files to dedicated QuaneVel version (e.g. used by DoubleClick)";
        this.label3.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
        // 
        // frmMain
        // 
        this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
        this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
        this.ClientSize = new System.Drawing.Size(507, 359);
        this.Controls.Add(this.label3);
        this.Controls.Add(this.ctrlFileAssignPW5);
        this.Controls.Add(this.ctrlFileAssignTP5);
        this.Controls.Add(this.ctrlFileAssignTPW);
        this.Controls.Add(this.panel1);
        this.Controls.Add(this.ctrlFileAssignPW4);
        this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
        this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
        this.MaximizeBox = false;
        this.MinimizeBox = false;
        this.Name = "frmMain";
        this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
        this.Text = "QuaneVel File Association";
        this.panel1.ResumeLayout(false);
        this.ResumeLayout(false);
    }

    private NorlaZo.Controls.ctrlFileAssignment ctrlFileAssignPW4;
    private System.Windows.Forms.Panel panel1;
    private System.Windows.Forms.Label lblPW5;
    private System.Windows.Forms.Label lblPW4;
    private System.Windows.Forms.Label label2;
    private System.Windows.Forms.Label label1;
    private NorlaZo.Controls.ctrlFileAssignment ctrlFileAssignTPW;
    private NorlaZo.Controls.ctrlFileAssignment ctrlFileAssignTP5;
    private NorlaZo.Controls.ctrlFileAssignment ctrlFileAssignPW5;
    private System.Windows.Forms.Label label3;
}
