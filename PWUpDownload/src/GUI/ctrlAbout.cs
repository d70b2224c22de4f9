/*
 * An about panel hosted in a parent window. After base initialization succeeds, it uses the source
 * add-in's name for the title and the window caption, and shows a fixed version string and the
 * assembly's file location. It also builds a language helper that OnLanguage later refreshes. OK
 * asks the host window to unload, and both Enter and Escape are routed to it.
 */
using System;
using System.Drawing;
using System.Windows.Forms;
using System.Reflection;
using PWID;
using PWID.Enumerations;
using PWUtil5;

namespace PWUpDownload.GUI
{
	/// <summary>
	/// Summary description for ctrlAbout.
	/// </summary>
	public class ctrlAbout : ctrlPWBase
	{
		private PictureBox pwLogo;
		private Label lblTitle;
		private Label lblVersion;
		private Label lblPath;
		private TextBox txtVersion;
		private TextBox txtPath;
		private Label lblCopyright;
		private GroupBox gpBottom;
		private Button bOk;
		private Label lblMail;
		private Label lblCompany;
		private Label lblDevelopment;
		private PictureBox pbIxmetiaLogo;
		/// <summary> 
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.IContainer components;

		private AddinBase mAddinBase = null;
		private clsControlLanguageHelper mLangHelper = null;

		public ctrlAbout()
		{
			InitializeComponent();
		}

		#region button
		private void bOk_Click(object sender, EventArgs e)
		{
			// Closing is requested from the host window object, not by closing ParentForm
			// directly.
			Wnd.BeginUnload(clsGuid.GetGuid(false), null, null);
		}
		#endregion

		#region ctrlConfigIndividual
		private void ctrlAbout_Load(object sender, EventArgs e)
		{
			// Making OK both the accept and cancel button lets Enter and Escape both run
			// bOk_Click. ParentForm must already exist when Load fires.
			this.ParentForm.AcceptButton = this.bOk;
			this.ParentForm.CancelButton = this.bOk;
		}
		#endregion

		#region identification
		public string id
		{
			get { return "{687F5D98-3D8D-40b8-9E32-D690E1BF1438}"; }
		}
		public QuaneVelEnumObjectTyp typ
		{
			get { return QuaneVelEnumObjectTyp.Tool; }
		}
		public string version
		{
			get { return "3.5.0.16"; }
		}
		public string Company
		{
			get { return "ixmetia GmbH"; }
		}
		public Icon CompanyIcon
		{
			get { return null; }
		}
		public string Description
		{
			get { return "QuaneVel Up-/Download-Manager Info"; }
		}
		public System.Drawing.Icon Icon
		{
			get { return null; }
		}
		#endregion

		#region initialization
		protected override bool OnInitialized()
		{
			bool b = base.OnInitialized();
			if(b)
			{
				// The as-cast gives null when Source is no AddinBase, and the next line would then
				// throw.
				mAddinBase = this.Source as AddinBase;
				this.lblTitle.Text = mAddinBase.Name;

				// set Dialogcaption
				this.Wnd.BeginSetCaption(clsGuid.GetGuid(false), mAddinBase.Name + " Info", null, null);

				// Shows the hard-coded version property, not the assembly's own version.
				this.txtVersion.Text = this.version;

				Assembly assem = Assembly.GetAssembly(GetType());
				this.txtPath.Text = assem.Location;

				// mLangHelper is set only when initialization succeeds, and OnLanguage
				// dereferences it and mAddinBase unguarded.
				mLangHelper = new clsControlLanguageHelper(mAddinBase.MainLanguage, this, null);
			}

			return b;
		}

		#endregion

		#region language
		protected override void OnLanguage()
		{
			base.OnLanguage ();
			// The language is set on the shared language object first, so the helper's update
			// reads the new language.
			mAddinBase.MainLanguage.SetLanguageLcid(this.Language, false);
			mLangHelper.Update();
		}
		#endregion

		#region cleanup
		protected override void Dispose( bool disposing )
		{
			if( disposing )
			{
				if(components != null)
					components.Dispose();
			}
			base.Dispose(disposing);
		}
		#endregion

		#region Designer generated code

		/// <summary> 
		/// Required method for Designer support - do not modify 
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ctrlAbout));
			this.lblTitle = new System.Windows.Forms.Label();
			this.lblVersion = new System.Windows.Forms.Label();
			this.lblPath = new System.Windows.Forms.Label();
			this.txtVersion = new System.Windows.Forms.TextBox();
			this.txtPath = new System.Windows.Forms.TextBox();
			this.lblCopyright = new System.Windows.Forms.Label();
			this.gpBottom = new System.Windows.Forms.GroupBox();
			this.bOk = new System.Windows.Forms.Button();
			this.lblMail = new System.Windows.Forms.Label();
			this.lblCompany = new System.Windows.Forms.Label();
			this.lblDevelopment = new System.Windows.Forms.Label();
			this.pbIxmetiaLogo = new System.Windows.Forms.PictureBox();
			this.pwLogo = new System.Windows.Forms.PictureBox();
			this.gpBottom.SuspendLayout();
			((System.ComponentModel.ISupportInitialize)(this.pbIxmetiaLogo)).BeginInit();
			((System.ComponentModel.ISupportInitialize)(this.pwLogo)).BeginInit();
			this.SuspendLayout();
			// 
			// lblTitle
			// 
			this.lblTitle.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Bold);
			this.lblTitle.Location = new System.Drawing.Point(52, 10);
			this.lblTitle.Name = "lblTitle";
			this.lblTitle.Size = new System.Drawing.Size(200, 24);
			this.lblTitle.TabIndex = 1;
			this.lblTitle.Text = "PWUpDownload Addin";
			// 
			// lblVersion
			// 
			this.lblVersion.Location = new System.Drawing.Point(52, 40);
			this.lblVersion.Name = "lblVersion";
			this.lblVersion.Size = new System.Drawing.Size(50, 16);
			this.lblVersion.TabIndex = 2;
			this.lblVersion.Text = "Version";
			// 
			// lblPath
			// 
			this.lblPath.Location = new System.Drawing.Point(52, 64);
			this.lblPath.Name = "lblPath";
			this.lblPath.Size = new System.Drawing.Size(50, 16);
			this.lblPath.TabIndex = 3;
			this.lblPath.Text = "Path";
			// 
			// txtVersion
			// 
			this.txtVersion.Location = new System.Drawing.Point(112, 38);
			this.txtVersion.Name = "txtVersion";
			this.txtVersion.ReadOnly = true;
			this.txtVersion.Size = new System.Drawing.Size(82, 20);
			this.txtVersion.TabIndex = 4;
			// 
			// txtPath
			// 
			this.txtPath.Location = new System.Drawing.Point(112, 62);
			this.txtPath.Name = "txtPath";
			this.txtPath.ReadOnly = true;
			this.txtPath.Size = new System.Drawing.Size(328, 20);
			this.txtPath.TabIndex = 5;
			// 
			// lblCopyright
			// 
			this.lblCopyright.Location = new System.Drawing.Point(52, 90);
			this.lblCopyright.Name = "lblCopyright";
			this.lblCopyright.Size = new System.Drawing.Size(294, 18);
			this.lblCopyright.TabIndex = 6;
			this.lblCopyright.Text = "© QuaneVel Consortium e.V. 2003-2004";
			// 
			// gpBottom
			// 
			this.gpBottom.BackColor = System.Drawing.SystemColors.Control;
			this.gpBottom.Controls.Add(this.bOk);
			this.gpBottom.Controls.Add(this.lblMail);
			this.gpBottom.Controls.Add(this.lblCompany);
			this.gpBottom.Controls.Add(this.lblDevelopment);
			this.gpBottom.Controls.Add(this.pbIxmetiaLogo);
			this.gpBottom.Dock = System.Windows.Forms.DockStyle.Bottom;
			this.gpBottom.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.gpBottom.Location = new System.Drawing.Point(0, 127);
			this.gpBottom.Name = "gpBottom";
			this.gpBottom.Size = new System.Drawing.Size(446, 184);
			this.gpBottom.TabIndex = 7;
			this.gpBottom.TabStop = false;
			// 
			// bOk
			// 
			this.bOk.FlatStyle = System.Windows.Forms.FlatStyle.System;
			this.bOk.Location = new System.Drawing.Point(360, 158);
			this.bOk.Name = "bOk";
			this.bOk.Size = new System.Drawing.Size(80, 22);
			this.bOk.TabIndex = 17;
			this.bOk.Text = "OK";
			this.bOk.Click += new System.EventHandler(this.bOk_Click);
			// 
			// lblMail
			// 
			this.lblMail.Location = new System.Drawing.Point(120, 136);
			this.lblMail.Name = "lblMail";
			this.lblMail.Size = new System.Drawing.Size(204, 12);
			this.lblMail.TabIndex = 16;
			this.lblMail.Text = "office@ixmetia.example";
			this.lblMail.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
			// 
			// lblCompany
			// 
			this.lblCompany.Location = new System.Drawing.Point(120, 108);
			this.lblCompany.Name = "lblCompany";
			this.lblCompany.Size = new System.Drawing.Size(204, 12);
			this.lblCompany.TabIndex = 15;
			this.lblCompany.Text = "ixmetia gmbh";
			this.lblCompany.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
			// 
			// lblDevelopment
			// 
			this.lblDevelopment.Location = new System.Drawing.Point(120, 80);
			this.lblDevelopment.Name = "lblDevelopment";
			this.lblDevelopment.Size = new System.Drawing.Size(204, 12);
			this.lblDevelopment.TabIndex = 14;
			this.lblDevelopment.Text = "Development";
			this.lblDevelopment.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
			// 
			// pbIxmetiaLogo
			// 
			this.pbIxmetiaLogo.Image = ((System.Drawing.Image)(resources.GetObject("pbIxmetiaLogo.Image")));
			this.pbIxmetiaLogo.Location = new System.Drawing.Point(120, 8);
			this.pbIxmetiaLogo.Name = "pbIxmetiaLogo";
			this.pbIxmetiaLogo.Size = new System.Drawing.Size(201, 50);
			this.pbIxmetiaLogo.TabIndex = 13;
			this.pbIxmetiaLogo.TabStop = false;
			// 
			// pwLogo
			// 
			this.pwLogo.Image = ((System.Drawing.Image)(resources.GetObject("pwLogo.Image")));
			this.pwLogo.Location = new System.Drawing.Point(8, 8);
			this.pwLogo.Name = "pwLogo";
			this.pwLogo.Size = new System.Drawing.Size(32, 32);
			this.pwLogo.TabIndex = 0;
			this.pwLogo.TabStop = false;
			// 
			// ctrlAbout
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.BackColor = System.Drawing.SystemColors.Control;
			this.Controls.Add(this.gpBottom);
			this.Controls.Add(this.lblCopyright);
			this.Controls.Add(this.txtPath);
			this.Controls.Add(this.txtVersion);
			this.Controls.Add(this.lblPath);
			this.Controls.Add(this.lblVersion);
			this.Controls.Add(this.lblTitle);
			this.Controls.Add(this.pwLogo);
			this.Name = "ctrlAbout";
			this.Size = new System.Drawing.Size(446, 311);
			this.Load += new System.EventHandler(this.ctrlAbout_Load);
			this.gpBottom.ResumeLayout(false);
			((System.ComponentModel.ISupportInitialize)(this.pbIxmetiaLogo)).EndInit();
			((System.ComponentModel.ISupportInitialize)(this.pwLogo)).EndInit();
			this.ResumeLayout(false);
			this.PerformLayout();

		}

		#endregion
	}
}
