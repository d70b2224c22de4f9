/*
 * Shows an information panel for a catalogue node. Once base initialization succeeds, it takes the
 * node from the base Source and reaches the shared language object through the node's device
 * object. It then sets the window caption to the node name plus " Info" and fills the embedded
 * version-info control. Language changes push the base language id into that shared object and
 * refresh both the helper-managed texts and the version-info control. Unload drops only the node
 * reference, while Dispose releases the language helper and the designer components.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

// Hilfsfunktionen für die PWDebug-Klasse (Tracing)
using PWUtil5;

//Schnittstellen zu QuaneVel
using PWID;


namespace PWDO_FDT.Controls
{
    /// <summary>
    /// Die Info-Box
    /// DE: Steuerelement für die Info-Anzeige der DTM-Version
    /// EN: Control for the DTM - Version - Info
    /// </summary>
    public class ctrlAboutCatalogueNode : PWUtil5.ctrlPWBase
    {

        #region Private Felder

        /// <summary>
        /// Node shown by this panel; assigned in OnInitialized and set back to null in OnUnload.
        /// </summary>
        private PWDO_FDT.Classes.clsCatalogueNode m_Source = null;
        /// <summary>
        /// Helper bound to this control and to m_MainLanguage; created in OnInitialized and
        /// disposed in Dispose, so SetLanguage works only after initialization.
        /// </summary>
        private clsControlLanguageHelper m_Language = null;
        /// <summary>
        /// Language object owned by the node's device object and shared with the helper and the
        /// version-info control; OnLanguage changes its LCID for all of them at once.
        /// </summary>
        private clsLanguage m_MainLanguage = null;

        #endregion

        private System.ComponentModel.IContainer components;
        public System.Windows.Forms.Label lblTitle;
        public System.Windows.Forms.Button btOK;
        internal ctrlDTMVersionInfo ctrlDTMVersionInfo;
        public System.Windows.Forms.PictureBox Image2;

        /// <summary>
        /// Methode zum Setzen der Texte, die der Sprache unterworfen sind.
        /// </summary>
        private void SetLanguage()
        {
            // Helper texts are refreshed first, then the embedded version-info control rebuilds
            // its own texts from the same language object.
            m_Language.Update();
            ctrlDTMVersionInfo.SetLanuguage();
        }

        /// <summary>
        /// Defines a new instance of the <see cref="ctrlAboutCatalogueNode"/> class.
        /// </summary>
        public ctrlAboutCatalogueNode()
            : base()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (components != null)
                {
                    components.Dispose();
                }
                if (m_Language != null)
                {
                    m_Language.Dispose();
                }
            }
            // Both references are cleared whether or not disposing is true, so this control keeps
            // no language object alive after Dispose.
            m_Language = null;
            m_MainLanguage = null;
            base.Dispose(disposing);
        }

        /// <summary>
        /// wird aufgerufen um die Steuerung in den initialisierten Zustand zu 
        /// versetzen
        ///</summary>
        /// <returns>True, falls das Steuerelement initialisiert werden konnte</returns>
        protected override bool OnInitialized()
        {
            bool res = false;
            try
            {
                PWDebug.TraceIn();
                // The node and language setup runs only if the base class initialized, so a failed
                // base step leaves res false and the fields null.
                if (base.OnInitialized())
                {
                    PWID.Interfaces.IQuaneVelCatalogueNode sourceBase = null;

                    // The cast throws if Source is not a clsCatalogueNode; the catch below reports
                    // it and the method returns false.
                    m_Source = (PWDO_FDT.Classes.clsCatalogueNode)base.Source;
                    sourceBase = m_Source;
                    // The node's DeviceObject must be a clsPWDO, whose main language is reused
                    // here instead of creating a new language object.
                    m_MainLanguage = ((PWDO_FDT.Classes.clsPWDO)sourceBase.DeviceObject).PWMainLanguage;
                    m_Language = new clsControlLanguageHelper(m_MainLanguage, this);

                    //Jetzt diese an das aktuelle Window anhängen
                    Wnd.BeginSetCaption(clsGuid.GetGuid(false), sourceBase.Name + " Info", null, null);

                    // DE: Erstellen des Textes für DTM - Information
                    // EN: creation of the DTM - information text
                    ctrlDTMVersionInfo.SetDtmInfo(m_MainLanguage, sourceBase, null);
                    // Reached only after caption and version text were set; any exception before
                    // this point leaves the result false.
                    res = true;
                }
                PWDebug.TraceOut();
            }
            catch (Exception ex)
            {
                PWDebug.ShowException(ex);
            }
            return res;
        }

        /// <summary>
        /// Wird aufgerufen zur Freigabe der Controls
        /// </summary>
        /// <returns>True falls erfolgreich</returns>
        protected override bool OnUnload()
        {
            bool res = false;
            try
            {
                PWDebug.TraceIn();
                if (base.OnUnload())
                {
                    // Only the node reference is released here; the language objects stay until
                    // Dispose.
                    m_Source = null;
                    res = true;
                }
                PWDebug.TraceOut();
            }
            catch (Exception ex)
            {
                PWDebug.ShowException(ex);
            }
            return res;
        }

        /// <summary>
        /// Diese Methode behandelt die Ereignisse, falls in den Einstellungen die Sprache des
        /// Benutzers verändert wird
        /// </summary>
        protected override void OnLanguage()
        {
            try
            {
                PWDebug.TraceIn();
                base.OnLanguage();

                // The new LCID is stored in the shared language object before SetLanguage runs, so
                // both the helper and the version-info control read strings in the new language.
                m_MainLanguage.SetLanguageLcid(base.Language, false);
                SetLanguage();
                PWDebug.TraceOut();
            }
            catch (Exception ex)
            {
                PWDebug.ShowException(ex);
            }
        }

        #region Vom Windows.Forms.Generierter Code

        /// <summary>
        /// Designer layout: a bold title at the top left, a picture stretched into 160x64 at the
        /// top right, the version-info block below, and an OK button anchored bottom right that
        /// returns DialogResult.OK.
        /// </summary>
        [System.Diagnostics.DebuggerStepThrough()]
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ctrlAboutCatalogueNode));
            this.lblTitle = new System.Windows.Forms.Label();
            this.btOK = new System.Windows.Forms.Button();
            this.Image2 = new System.Windows.Forms.PictureBox();
            this.ctrlDTMVersionInfo = new PWDO_FDT.Controls.ctrlDTMVersionInfo();
            ((System.ComponentModel.ISupportInitialize)(this.Image2)).BeginInit();
            this.SuspendLayout();
            // 
            // lblTitle
            // 
            this.lblTitle.BackColor = System.Drawing.SystemColors.Control;
            this.lblTitle.Cursor = System.Windows.Forms.Cursors.Default;
            this.lblTitle.Font = new System.Drawing.Font("Microsoft Sans Serif", 9F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblTitle.ForeColor = System.Drawing.SystemColors.ControlText;
            this.lblTitle.Location = new System.Drawing.Point(17, 23);
            this.lblTitle.Name = "lblTitle";
            this.lblTitle.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.lblTitle.Size = new System.Drawing.Size(200, 24);
            this.lblTitle.TabIndex = 14;
            this.lblTitle.Text = "FDT DTM Information";
            // 
            // btOK
            // 
            this.btOK.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.btOK.BackColor = System.Drawing.SystemColors.Control;
            this.btOK.CausesValidation = false;
            this.btOK.Cursor = System.Windows.Forms.Cursors.Default;
            this.btOK.DialogResult = System.Windows.Forms.DialogResult.OK;
            this.btOK.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.btOK.ForeColor = System.Drawing.SystemColors.ControlText;
            this.btOK.Location = new System.Drawing.Point(392, 436);
            this.btOK.Name = "btOK";
            this.btOK.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.btOK.Size = new System.Drawing.Size(80, 22);
            this.btOK.TabIndex = 1;
            this.btOK.Text = "&OK";
            this.btOK.UseVisualStyleBackColor = false;
            // 
            // Image2
            // 
            this.Image2.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.Image2.Cursor = System.Windows.Forms.Cursors.Default;
            this.Image2.Image = ((System.Drawing.Image)(resources.GetObject("Image2.Image")));
            this.Image2.Location = new System.Drawing.Point(312, 0);
            this.Image2.Name = "Image2";
            this.Image2.Size = new System.Drawing.Size(160, 64);
            this.Image2.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.Image2.TabIndex = 18;
            this.Image2.TabStop = false;
            // 
            // ctrlDTMVersionInfo
            // 
            this.ctrlDTMVersionInfo.Location = new System.Drawing.Point(8, 70);
            this.ctrlDTMVersionInfo.Name = "ctrlDTMVersionInfo";
            this.ctrlDTMVersionInfo.Size = new System.Drawing.Size(464, 356);
            this.ctrlDTMVersionInfo.TabIndex = 17;
            // 
            // ctrlAboutCatalogueNode
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.ctrlDTMVersionInfo);
            this.Controls.Add(this.btOK);
            this.Controls.Add(this.lblTitle);
            this.Controls.Add(this.Image2);
            this.ForeColor = System.Drawing.SystemColors.ControlText;
            this.Name = "ctrlAboutCatalogueNode";
            this.Size = new System.Drawing.Size(480, 468);
            ((System.ComponentModel.ISupportInitialize)(this.Image2)).EndInit();
            this.ResumeLayout(false);

        }

        #endregion

    }
}
