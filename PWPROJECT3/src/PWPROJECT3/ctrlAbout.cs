/*
 * Shows an about panel for the add-in with its name as the title, its version, and the file path
 * of the assembly that holds the add-in class. The panel is filled in OnInitialized from the
 * clsAddin that the base class supplies as Source, so Source and the language must be set before
 * initialisation. OnLanguage re-applies the localized texts through a language helper built on the
 * add-in's language object. OnUnload drops the add-in reference and Dispose drops the helper, so
 * neither is usable once the panel is torn down.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using PWID;
using PWID.Enumerations;
using PWID.Interfaces;
using PWUtil5;
using System.Reflection;

namespace PWPROJECT3
{
    /// <summary>
    /// PWPROJECT ctrl to Memu about
    /// </summary>
    /// <remarks>
    /// </remarks>
	public class ctrlAbout : ctrlPWBase
	{
        /// <summary>
        /// Owns the ToolTip, which is created with this container, so disposing the container also
        /// disposes the tooltip.
        /// </summary>
        private IContainer components;
		internal System.Windows.Forms.Label lblMail;
		internal System.Windows.Forms.Label lblSelbeRo;
		internal System.Windows.Forms.Label lblDevelopment;
		internal System.Windows.Forms.Label lblCopyright;
		public System.Windows.Forms.PictureBox PictureBox1;
		internal System.Windows.Forms.GroupBox GroupBox1;
		internal System.Windows.Forms.TextBox txtPath;
		internal System.Windows.Forms.Label lblPath;
		internal System.Windows.Forms.TextBox txtVersion;
		internal System.Windows.Forms.Label lblVersion;
		public System.Windows.Forms.Button btOK;
		public System.Windows.Forms.Label lblTitle;
		public System.Windows.Forms.PictureBox Image1;
		private System.Windows.Forms.ToolTip ToolTip;

        /// <summary>
        /// Set in OnInitialized and cleared in OnUnload; OnLanguage checks it for null before
        /// touching the add-in's language.
        /// </summary>
        private clsAddin m_Source;
        /// <summary>
        /// Created in OnInitialized and released in Dispose; OnLanguage calls Update on it with no
        /// null check.
        /// </summary>
        private clsControlLanguageHelper m_Language;

		public ctrlAbout()
			: base() // This call is required by the Windows Form Designer.
		{
            InitializeComponent();
		}


		protected override void Dispose(bool disposing)
		{
			if (disposing)
			{
                if (this.components != null)
                {
                    this.components.Dispose();
                }

                // 20. 08. 08 : memory-management
				this.m_Language = null;

			}
			base.Dispose(disposing);
		}

		#region Component Designer generated code
        /// <summary>
        ///Required method for Designer support - do not change
        ///the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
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

		//********* 
		//  Methods



		protected override string IQuaneVelDescriptor_Id
		{
			get
			{
				return Consts.CCLASSID_CTRL_ABOUT;
			}
		}

		#region overwritten methodes from Base

		protected override bool OnInitialized()
		{
            // Stays false when base initialisation fails, and then none of the fields or the
            // caption are filled.
            bool result = false;
			PWDebug.TraceIn();

            // have to set before OnInitialize: Source, Wnd, Language, LanguageId
			if (base.OnInitialized() == true)
			{
				//Get Source
                m_Source = (clsAddin)base.Source;

                // MainLanguage is null after the add-in has unloaded, so this needs an add-in that
                // is still initialised.
                m_Language = new clsControlLanguageHelper(this.m_Source.MainLanguage, this, null);
                
                // Shows the path of the assembly that holds the add-in class.
                Assembly addinAssembly = Assembly.GetAssembly(m_Source.GetType());
                this.txtPath.Text = addinAssembly.Location;
                this.ToolTip.SetToolTip(this.txtPath, addinAssembly.Location);

                // Version and name are read once here; the path and version boxes are read-only
                // and are not refreshed later.
                this.txtVersion.Text = this.m_Source.Version;

                string sCaption = this.m_Source.Name;

                this.lblTitle.Text = sCaption;
                // The host window caption gets " Info" appended to the add-in name.
                this.Wnd.BeginSetCaption(clsGuid.GetGuid(false), sCaption + " Info", null, null);
				
                result = true;
			}
			PWDebug.TraceOut();
			return result;
		}


		protected override bool OnUnload()
		{
			// The add-in reference is released only when the base unload succeeds; otherwise it is
			// kept and false is returned.
			bool result = false;
			PWDebug.TraceIn();

			// call base at start
			if (base.OnUnload() == true)
			{
                // Release Objekt
                m_Source = null;

				result = true;
			}
			PWDebug.TraceOut();

			return result;
		}


		/// <summary>
		/// Runs on each language change after the base has updated its language value, which is
		/// then passed to the add-in.
		/// </summary>
		protected override void OnLanguage()
		{
			PWDebug.TraceIn();
			// call base at start
			base.OnLanguage();

            // set the language ressource
            if (this.m_Source != null && this.m_Source.MainLanguage != null)
            {
                // This changes the add-in's shared language object, not only the one this control
                // uses.
                this.m_Source.MainLanguage.SetLanguageLcid(base.Language, false);
            }

            // Expects OnInitialized to have run already; m_Language is null before that and after
            // Dispose.
            this.m_Language.Update();
			PWDebug.TraceOut();
		}


		protected override void OnLoad(EventArgs e)
		{
			PWDebug.TraceIn();

            // OK is both the accept and the cancel button, so Enter and Escape both close the
            // panel; this needs a parent form.
            this.ParentForm.AcceptButton = this.btOK;
            this.ParentForm.CancelButton = this.btOK;

			PWDebug.TraceOut();

			// call base at end
			base.OnLoad(e);
		}

		#endregion
	}
}
