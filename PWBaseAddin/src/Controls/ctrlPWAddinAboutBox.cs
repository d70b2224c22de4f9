    /*
     * About box that shows the source add-in's version and the file path of its assembly, filled
     * in by the base control's initialise hook. Its OK button sets DialogResult.OK on the parent
     * form.
     */
    using PWID.EventArgs;
    using System;
    using PWID.Interfaces;
    using PWID.Enumerations;
    using System.Windows.Forms;
    using System.Reflection;
    using PWBaseAddin.BaseControls;
    using System.ComponentModel;

    namespace PWBaseAddin.Controls
{

  /// <summary>
  /// About box of an add-in.
  /// </summary>
  public class ctrlPWAddinAboutBox : ctrlPWBaseAddinControl
  {
    private System.ComponentModel.IContainer components;
    private System.Windows.Forms.Label lblCopyright;
    private TextBox txtPath;
    private Label lblPath;
    private TextBox txtVersion;
    private Label lblVersion;
    private Button btOK;
    private Label lblTitle;
    private PictureBox Image1;
    private ToolTip ToolTip;

    public ctrlPWAddinAboutBox()
    {
      //
      // Required for Windows Form Designer support
      //
      InitializeComponent();
    }

    /// <summary>
    /// Clean up any resources being used.
    /// </summary>
    protected override void Dispose(bool disposing)
    {
      if (disposing && (components != null))
      {
        components.Dispose();
      }
      base.Dispose(disposing);
    }

    #region Component Designer generated code
    private void InitializeComponent()
    {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ctrlPWAddinAboutBox));
            this.lblCopyright = new System.Windows.Forms.Label();
            this.txtPath = new System.Windows.Forms.TextBox();
            this.lblPath = new System.Windows.Forms.Label();
            this.txtVersion = new System.Windows.Forms.TextBox();
            this.lblVersion = new System.Windows.Forms.Label();
            this.btOK = new System.Windows.Forms.Button();
            this.lblTitle = new System.Windows.Forms.Label();
            this.Image1 = new System.Windows.Forms.PictureBox();
            this.ToolTip = new System.Windows.Forms.ToolTip(this.components);
            ((System.ComponentModel.ISupportInitialize)(this.Image1)).BeginInit();
            this.SuspendLayout();
            // 
            // lblCopyright
            // 
            this.lblCopyright.Location = new System.Drawing.Point(52, 88);
            this.lblCopyright.Name = "lblCopyright";
            this.lblCopyright.Size = new System.Drawing.Size(294, 18);
            this.lblCopyright.TabIndex = 36;
            this.lblCopyright.Tag = "NOLANG";
            this.lblCopyright.Text = "© Northwind Group 2003-2009";
            // 
            // txtPath
            // 
            this.txtPath.BackColor = System.Drawing.SystemColors.Control;
            this.txtPath.Location = new System.Drawing.Point(112, 60);
            this.txtPath.Name = "txtPath";
            this.txtPath.ReadOnly = true;
            this.txtPath.Size = new System.Drawing.Size(328, 20);
            this.txtPath.TabIndex = 33;
            // 
            // lblPath
            // 
            this.lblPath.Location = new System.Drawing.Point(52, 62);
            this.lblPath.Name = "lblPath";
            this.lblPath.Size = new System.Drawing.Size(50, 16);
            this.lblPath.TabIndex = 32;
            this.lblPath.Text = "Pfad";
            // 
            // txtVersion
            // 
            this.txtVersion.BackColor = System.Drawing.SystemColors.Control;
            this.txtVersion.Location = new System.Drawing.Point(112, 36);
            this.txtVersion.Name = "txtVersion";
            this.txtVersion.ReadOnly = true;
            this.txtVersion.Size = new System.Drawing.Size(82, 20);
            this.txtVersion.TabIndex = 31;
            // 
            // lblVersion
            // 
            this.lblVersion.Location = new System.Drawing.Point(52, 38);
            this.lblVersion.Name = "lblVersion";
            this.lblVersion.Size = new System.Drawing.Size(50, 16);
            this.lblVersion.TabIndex = 30;
            this.lblVersion.Text = "Version";
            // 
            // btOK
            // 
            this.btOK.BackColor = System.Drawing.SystemColors.Control;
            this.btOK.CausesValidation = false;
            this.btOK.Cursor = System.Windows.Forms.Cursors.Default;
            this.btOK.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.btOK.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.btOK.ForeColor = System.Drawing.SystemColors.ControlText;
            this.btOK.Location = new System.Drawing.Point(360, 112);
            this.btOK.Name = "btOK";
            this.btOK.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.btOK.Size = new System.Drawing.Size(80, 22);
            this.btOK.TabIndex = 27;
            this.btOK.Text = "&OK";
            this.btOK.UseVisualStyleBackColor = false;
            // 
            // lblTitle
            // 
            this.lblTitle.BackColor = System.Drawing.SystemColors.Control;
            this.lblTitle.Cursor = System.Windows.Forms.Cursors.Default;
            this.lblTitle.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblTitle.ForeColor = System.Drawing.SystemColors.ControlText;
            this.lblTitle.Location = new System.Drawing.Point(52, 8);
            this.lblTitle.Name = "lblTitle";
            this.lblTitle.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.lblTitle.Size = new System.Drawing.Size(200, 24);
            this.lblTitle.TabIndex = 28;
            this.lblTitle.Tag = "NOLANG";
            this.lblTitle.Text = "Addin";
            // 
            // Image1
            // 
            this.Image1.Cursor = System.Windows.Forms.Cursors.Default;
            this.Image1.Image = ((System.Drawing.Image)(resources.GetObject("Image1.Image")));
            this.Image1.Location = new System.Drawing.Point(8, 6);
            this.Image1.Name = "Image1";
            this.Image1.Size = new System.Drawing.Size(32, 32);
            this.Image1.TabIndex = 29;
            this.Image1.TabStop = false;
            // 
            // ctrlPWAddinAboutBox
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.Controls.Add(this.lblCopyright);
            this.Controls.Add(this.txtPath);
            this.Controls.Add(this.lblPath);
            this.Controls.Add(this.txtVersion);
            this.Controls.Add(this.lblVersion);
            this.Controls.Add(this.btOK);
            this.Controls.Add(this.lblTitle);
            this.Controls.Add(this.Image1);
            this.Name = "ctrlPWAddinAboutBox";
            this.Size = new System.Drawing.Size(446, 143);
            ((System.ComponentModel.ISupportInitialize)(this.Image1)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

    }
    #endregion

    protected override void OnLoad(EventArgs e)
    {
      // OK serves as both the accept and the cancel button, so Enter and Esc both press it.
      this.ParentForm.AcceptButton = btOK;
      this.ParentForm.CancelButton = btOK;
      base.OnLoad (e);
    }

    protected override bool OnControlInitialise()
    {
      bool success = false;
      //
      txtVersion.Text = ((IQuaneVelDescriptor)SourceObject).Version;
      // Uses the assembly of the source object's runtime type, so a derived add-in in another
      // assembly shows its own file. The tooltip lets the whole path be read when it is wider than
      // the box.
      Assembly sourceass = Assembly.GetAssembly(this.SourceObject.GetType());
      txtPath.Text = sourceass.Location;
      ToolTip.SetToolTip(txtPath,sourceass.Location);
      //
      success = true;
      return (success);
    }
  }
}
