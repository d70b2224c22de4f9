/*
 * Shows the about panel with the add-in's name, version and assembly location, using the layout
 * built in InitializeComponent. OnControlInitialise takes the clsAddin from SourceObject, creates
 * a language helper on its MainLanguage, fills the fields and sets the parent's caption.
 * OnLanguage re-applies the current language through that helper. OnLoad makes the OK button both
 * the accept and the cancel button of the parent form.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Reflection;
using System.Windows.Forms;

using PWBaseAddin.BaseControls;
using PWID.Enumerations;
using PWID.Interfaces;
using PWUtil5;


namespace PWPLANT
{
    public class ctrlAbout : ctrlPWBaseAddinControl
    {
        private IContainer components;

        internal Label lblMail;
        internal Label lblSelbeRo;
        internal Label lblDevelopment;
        internal Label lblCopyright;
        public PictureBox PictureBox1;
        internal GroupBox GroupBox1;
        internal TextBox txtPath;
        internal Label lblPath;
        internal TextBox txtVersion;
        internal Label lblVersion;
        public Button btOK;
        public Label lblTitle;
        public PictureBox Image1;

        private clsAddin m_Source;
        private ToolTip ToolTip;
        private clsControlLanguageHelper m_Language;


        #region Constructors

        public ctrlAbout()
        {
            InitializeComponent();

            // Registers the control under the about class id from Consts, which matches the id the
            // add-in uses for its About interface type.
            base.SetQuaneVelDescriptor(Consts.CCLASSID_CTRL_ABOUT, "");
        }


        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (components != null)
                {
                    components.Dispose();
                }

                // Releases the language helper reference together with the designer components.
                m_Language = null;
            }
            base.Dispose(disposing);
        }

        #endregion Constructors


        #region Windows Form Designer Code

        private void InitializeComponent()
        {
            components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ctrlAbout));
            this.lblMail = new System.Windows.Forms.Label();
            this.lblSelbeRo = new System.Windows.Forms.Label();
            this.lblDevelopment = new System.Windows.Forms.Label();
            this.lblCopyright = new System.Windows.Forms.Label();
            this.PictureBox1 = new System.Windows.Forms.PictureBox();
            this.GroupBox1 = new System.Windows.Forms.GroupBox();
            this.txtPath = new System.Windows.Forms.TextBox();
            this.lblPath = new System.Windows.Forms.Label();
            this.txtVersion = new System.Windows.Forms.TextBox();
            this.lblVersion = new System.Windows.Forms.Label();
            this.btOK = new System.Windows.Forms.Button();
            this.lblTitle = new System.Windows.Forms.Label();
            this.Image1 = new System.Windows.Forms.PictureBox();
            this.ToolTip = new System.Windows.Forms.ToolTip(this.components);
            ((System.ComponentModel.ISupportInitialize)(this.PictureBox1)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.Image1)).BeginInit();
            this.SuspendLayout();
            // 
            // lblMail
            // 
            this.lblMail.Location = new System.Drawing.Point(148, 174);
            this.lblMail.Name = "lblMail";
            this.lblMail.Size = new System.Drawing.Size(176, 18);
            this.lblMail.TabIndex = 39;
            this.lblMail.Tag = "NOLANG";
            this.lblMail.Text = "info@selbero.example";
            // 
            // lblSelbeRo
            // 
            this.lblSelbeRo.Location = new System.Drawing.Point(148, 148);
            this.lblSelbeRo.Name = "lblSelbeRo";
            this.lblSelbeRo.Size = new System.Drawing.Size(176, 18);
            this.lblSelbeRo.TabIndex = 38;
            this.lblSelbeRo.Tag = "NOLANG";
            this.lblSelbeRo.Text = "SELBERO";
            // 
            // lblDevelopment
            // 
            this.lblDevelopment.Location = new System.Drawing.Point(148, 124);
            this.lblDevelopment.Name = "lblDevelopment";
            this.lblDevelopment.Size = new System.Drawing.Size(176, 18);
            this.lblDevelopment.TabIndex = 37;
            this.lblDevelopment.Text = "Softwareentwicklung";
            // 
            // lblCopyright
            // 
            this.lblCopyright.Location = new System.Drawing.Point(52, 88);
            this.lblCopyright.Name = "lblCopyright";
            this.lblCopyright.Size = new System.Drawing.Size(294, 18);
            this.lblCopyright.TabIndex = 36;
            this.lblCopyright.Tag = "NOLANG";
            this.lblCopyright.Text = "© QuaneVel Consortium e.V. 2003-2006";
            // 
            // PictureBox1
            // 
            this.PictureBox1.Cursor = System.Windows.Forms.Cursors.Default;
            this.PictureBox1.Image = ((System.Drawing.Image)(resources.GetObject("PictureBox1.Image")));
            this.PictureBox1.Location = new System.Drawing.Point(48, 124);
            this.PictureBox1.Name = "PictureBox1";
            this.PictureBox1.Size = new System.Drawing.Size(70, 76);
            this.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.PictureBox1.TabIndex = 35;
            this.PictureBox1.TabStop = false;
            // 
            // GroupBox1
            // 
            this.GroupBox1.Location = new System.Drawing.Point(4, 110);
            this.GroupBox1.Name = "GroupBox1";
            this.GroupBox1.Size = new System.Drawing.Size(440, 7);
            this.GroupBox1.TabIndex = 34;
            this.GroupBox1.TabStop = false;
            this.GroupBox1.Tag = "NOLANG";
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
            this.btOK.Location = new System.Drawing.Point(360, 206);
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
            this.lblTitle.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((System.Byte)(0)));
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
            // ctrlAbout
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.lblMail);
            this.Controls.Add(this.lblSelbeRo);
            this.Controls.Add(this.lblDevelopment);
            this.Controls.Add(this.lblCopyright);
            this.Controls.Add(this.PictureBox1);
            this.Controls.Add(this.GroupBox1);
            this.Controls.Add(this.txtPath);
            this.Controls.Add(this.lblPath);
            this.Controls.Add(this.txtVersion);
            this.Controls.Add(this.lblVersion);
            this.Controls.Add(this.btOK);
            this.Controls.Add(this.lblTitle);
            this.Controls.Add(this.Image1);
            this.Name = "ctrlAbout";
            this.Size = new System.Drawing.Size(446, 232);
            ((System.ComponentModel.ISupportInitialize)(this.PictureBox1)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.Image1)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }
        #endregion


        #region Methods

        protected override bool OnControlInitialise()
        {
            bool b = false;

            try
            {
                PWDebug.TraceIn();

                // SourceObject must be a clsAddin; otherwise the cast throws, the catch reports it
                // and the method returns false.
                m_Source = (clsAddin)base.SourceObject;
                m_Language = new clsControlLanguageHelper(m_Source.MainLanguage, this, null);
                // The path box and its tooltip show the file location of the assembly that
                // contains the add-in class.
                Assembly a = Assembly.GetAssembly(m_Source.GetType());
                txtPath.Text = a.Location;
                this.ToolTip.SetToolTip(this.txtPath, a.Location);
                txtVersion.Text = ((IQuaneVelDescriptor)m_Source).Version;
                string s = ((IQuaneVelInfomation)m_Source).Name;
                this.lblTitle.Text = s;

                // The caption is the add-in name plus " Info", for example "Plant view Info" with
                // the default name.
                ControlParent.BeginSetCaption(clsGuid.GetGuid(false), s + " Info", null, null);

                b = true;

                PWDebug.TraceOut(null);
            }
            catch (Exception e)
            {
                PWUtil5.PWDebug.ShowException(e);
            }

            return b;
        }


        protected override bool OnControlUnload()
        {
            bool b = false;

            try
            {
                PWDebug.TraceIn();

                // Drops the add-in reference before the base unload, so OnLanguage afterwards
                // skips the LCID switch.
                m_Source = null;

                b = base.OnControlUnload();

                PWDebug.TraceOut(null);
            }
            catch (Exception e)
            {
                PWUtil5.PWDebug.ShowException(e);
            }

            return b;
        }


        protected override void OnLanguage()
        {
            base.OnLanguage();

            try
            {
                PWDebug.TraceIn();

                // Switches the shared add-in language object to this control's LCID before the
                // helper re-reads its texts.
                if (m_Source != null && m_Source.MainLanguage != null)
                {
                    m_Source.MainLanguage.SetLanguageLcid(this.Language, false);
                }

                m_Language.Update();

                PWDebug.TraceOut(null);
            }
            catch (Exception e)
            {
                PWUtil5.PWDebug.ShowException(e);
            }
        }


        protected override void OnLoad(EventArgs e)
        {
            try
            {
                PWDebug.TraceIn();

                // With both buttons set to btOK, whose DialogResult is OK, Enter and Escape both
                // close the form; if ParentForm is null the exception is reported and base.OnLoad
                // still runs.
                this.ParentForm.AcceptButton = btOK;
                this.ParentForm.CancelButton = btOK;

                PWDebug.TraceOut(null);
            }
            catch (Exception ex)
            {
                PWUtil5.PWDebug.ShowException(ex);
            }

            base.OnLoad(e);
        }
        #endregion Methods

    } // end class ctrlAbout

} // end namespace PWPLANT
