/*
 * Shows an options panel with two drop-down lists and three buttons, working on the add-in that
 * arrives as SourceObject. OnControlInitialise copies the add-in's generic-DTM and
 * master-configuration values into the lists and then creates the language helper. OK copies the
 * list positions back before unloading, while Cancel only unloads. Each list index stands directly
 * for an enum value both ways, so the item order must follow the enums. The assignment button
 * opens a modal editor on the same add-in.
 */
using System;
using System.Windows.Forms;
using PWBaseAddin.TopologyScan.Interfaces;
using PWTopologyScan.Forms;
using PWUtil5;

namespace PWTopologyScan
{
    /// <summary>
    /// Options of the topology scan (ShowOptions): use of generic DTMs, the master configuration
    /// and the stored device assignment list. OK writes the choices to the add-in, which keeps
    /// them in the registry.
    /// </summary>
    public class ctrlOptions : PWBaseAddin.BaseControls.ctrlPWBaseAddinControl
    {
        private Label lblGenericDtm;
        private ComboBox cbGenericDtm;
        private Label lblMasterConfiguration;
        private ComboBox cbMasterConfiguration;
        private Button btAssignmentList;
        private Button btOK;
        private Button btCancel;
        /// <summary>
        /// Set only in OnControlInitialise; until then OnLanguage does nothing.
        /// </summary>
        private clsControlLanguageHelper m_Language = null;

        public ctrlOptions()
        {
            lblGenericDtm = new Label();
            cbGenericDtm = new ComboBox();
            lblMasterConfiguration = new Label();
            cbMasterConfiguration = new ComboBox();
            btAssignmentList = new Button();
            btOK = new Button();
            btCancel = new Button();

            lblGenericDtm.Name = "lblGenericDtm";
            lblGenericDtm.Text = "Generic DTMs:";
            lblGenericDtm.SetBounds(8, 12, 140, 20);
            cbGenericDtm.Name = "cbGenericDtm";
            cbGenericDtm.DropDownStyle = ComboBoxStyle.DropDownList;
            // Items in the order of enumUseGenericDtm, so the index is the enum value.
            cbGenericDtm.Items.AddRange(new object[] { "Do not show", "Show", "Show and use" });
            cbGenericDtm.SetBounds(150, 9, 200, 21);
            lblMasterConfiguration.Name = "lblMasterConfiguration";
            lblMasterConfiguration.Text = "Master configuration:";
            lblMasterConfiguration.SetBounds(8, 42, 140, 20);
            cbMasterConfiguration.Name = "cbMasterConfiguration";
            cbMasterConfiguration.DropDownStyle = ComboBoxStyle.DropDownList;
            // Items in the order of enumMasterConfiguration.
            cbMasterConfiguration.Items.AddRange(new object[] { "Plugged devices", "Configured devices", "Ask during scan" });
            cbMasterConfiguration.SetBounds(150, 39, 200, 21);
            btAssignmentList.Name = "btAssignmentList";
            btAssignmentList.Text = "&Device assignments ...";
            btAssignmentList.SetBounds(150, 72, 200, 23);
            btAssignmentList.Click += new EventHandler(btAssignmentList_Click);
            btOK.Name = "btOK";
            btOK.Text = "&OK";
            btOK.SetBounds(196, 112, 75, 23);
            btOK.Click += new EventHandler(btOK_Click);
            btCancel.Name = "btCancel";
            btCancel.Text = "&Cancel";
            btCancel.SetBounds(277, 112, 75, 23);
            btCancel.Click += new EventHandler(btCancel_Click);
            Controls.AddRange(new Control[] { lblGenericDtm, cbGenericDtm, lblMasterConfiguration, cbMasterConfiguration, btAssignmentList, btOK, btCancel });
            Name = "ctrlOptions";
            Size = new System.Drawing.Size(360, 145);

            SetQuaneVelDescriptor("{A3F0C2D4-6B1E-4C57-9D2A-7E5B3F81C604}", "");
            Caption = "Topology Scan Options";
        }

        protected override void Dispose(bool disposing)
        {
            // The helper is disposed only when disposing, but the field is cleared either way, so
            // a later OnLanguage call skips it.
            if (disposing && (m_Language != null)) m_Language.Dispose();
            m_Language = null;
            base.Dispose(disposing);
        }

        protected override bool OnControlInitialise()
        {
            clsPWAddin addin = SourceObject as clsPWAddin;
            // With no clsPWAddin the lists stay unselected and no language helper exists, and
            // false is returned.
            if (addin == null) return false;

            // The enum value becomes the list position unchanged, so it must lie between 0 and 2
            // for three items; e.g. a stored value of 2 selects "Show and use".
            cbGenericDtm.SelectedIndex = (int)addin.UseGenericDTM;
            cbMasterConfiguration.SelectedIndex = (int)addin.MasterConfiguration;
            m_Language = new clsControlLanguageHelper(addin.MainLanguage, this);
            // Called here because m_Language has only just been created; any earlier call found it
            // null.
            OnLanguage();
            return true;
        }

        protected override void OnLanguage()
        {
            if (m_Language != null)
            {
                m_Language.Update();
                // The caption text is looked up with the control's Name as key and the English
                // text as the second argument.
                Caption = m_Language.GetString(Name, "Topology Scan Options");
            }
        }

        private void btAssignmentList_Click(object sender, EventArgs e)
        {
            // A direct cast, unlike the 'as' checks elsewhere, so a SourceObject that is not a
            // clsPWAddin throws InvalidCastException here.
            using (frmEditAssigmentList frm = new frmEditAssigmentList((clsPWAddin)SourceObject))
            {
                frm.ShowDialog(this);
            }
        }

        private void btOK_Click(object sender, EventArgs e)
        {
            clsPWAddin addin = SourceObject as clsPWAddin;
            if (addin != null)
            {
                // Converting SelectedIndex back to the enum works only while the items keep the
                // enum order.
                addin.UseGenericDTM = (enumUseGenericDtm)cbGenericDtm.SelectedIndex;
                addin.MasterConfiguration = (enumMasterConfiguration)cbMasterConfiguration.SelectedIndex;
            }
            // The control unloads even when no add-in was found, in which case nothing is stored;
            // each call passes a newly made GUID.
            if (ControlParent != null) ControlParent.BeginUnload(clsGuid.GetGuid(), null, null);
        }

        private void btCancel_Click(object sender, EventArgs e)
        {
            // Cancel leaves the add-in untouched, so any list changes are dropped.
            if (ControlParent != null) ControlParent.BeginUnload(clsGuid.GetGuid(), null, null);
        }
    }
}
