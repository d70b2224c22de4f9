/*
 * Shows one DTM configuration issue and lets the user resolve it through a menu built from the
 * project node. btSelect_Click fills a context menu from two menu queries on the project node.
 * DTMMenu_Click then either hosts a window control from the UI kernel in panelUI or starts a
 * project node action. Closing goes through an asynchronous unload of the hosted control, and
 * PWCtrl_UnloadEvent finishes it by marking the issue Changed and calling IssueUIClosed. m_PWCtrl
 * is the state all of these share: it is non-null only while a window is hosted. The control also
 * implements IQuaneVelDescriptor, with its own Id, a fixed object type and an empty version.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows.Forms;

using PWBaseAddin.TopologyScan.Interfaces;
using PWBaseAddin.TopologyScan.Classes;
using PWID.Interfaces;
using PWID.Enumerations;
using PWID.EventArgs;
using PWUtil5;

using PWBaseAddin.TopologyScan.Classes.Issues;
using PWID.Classes;

namespace PWTopologyScan.Controls.Issues
{
    public partial class ctrlIssueDTMConfiguration : ctrlIssueBase, 
                                                     IQuaneVelDescriptor
    {

        /// <summary>
        /// Set once in the constructor to a new GUID string, so each control instance reports its
        /// own Id.
        /// </summary>
        private string m_Id = ""; 

        string IQuaneVelDescriptor.Id 
        {
            get
            {
                return m_Id;
            }
        }

        /// <summary>
        /// Always reports ProjectScanDlg, whatever menu item or window is in use.
        /// </summary>
        PWID.Enumerations.QuaneVelEnumObjectTyp IQuaneVelDescriptor.ObjectTyp
        {
            get
            {
                return QuaneVelEnumObjectTyp.ProjectScanDlg;
            }
        }

        string IQuaneVelDescriptor.Version
        {
            get
            {
                return "";
            }
        }

        /// <summary>
        /// The hosted window control. It is set in DTMMenu_Click and cleared on a successful unload
        /// or in Dispose. Whether it is null decides if closing must wait for an unload or can
        /// finish at once.
        /// </summary>
        private IQuaneVelWindow m_PWCtrl;

        private ctrlIssueDTMConfiguration()
        {
        }

        public ctrlIssueDTMConfiguration(clsIssueBase issue, clsPWAddin addin)
            : base(issue, addin)
        {
            InitializeComponent();
            // Moves panelUI to the front of the z-order, which in WinForms also makes it dock
            // last. Its Fill then takes only the space left after the bottom button bar.
            panelUI.BringToFront();

            m_Id = clsGuid.GetGuid(false);
            lblIssueReason.Text = issue.Reason;
            // The Done bar starts visible only when the node has more than one issue.
            // DTMMenu_Click shows it whenever a window gets hosted.
            buttonBar.Visible = (issue.Node.IssueList.Count > 1);
        }

        /// <summary>
        /// The unload handler is detached before BeginUnload is called, so the unload's completion
        /// does not run PWCtrl_UnloadEvent against this disposed control.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            if (disposing && m_PWCtrl != null)
            {
                m_PWCtrl.UnloadEvent -= new EventHandler<QuaneVelEventActionBaseArgs>(PWCtrl_UnloadEvent);
                m_PWCtrl.BeginUnload(clsGuid.GetGuid(false), null, null);
            }
            m_PWCtrl = null;
            base.Dispose(disposing);
        }

        /// <summary>
        /// With a hosted window, this returns true once the unload request has started, and the
        /// issue closes later in PWCtrl_UnloadEvent. Without one, it closes at once through
        /// IssueUIClosed and returns false.
        /// </summary>
        public override bool CloseIssue()
        {
            bool ret = false;
            if (m_PWCtrl != null)
            {
                IAsyncResult ar = m_PWCtrl.BeginUnload(clsGuid.GetGuid(false), null, null);
                ret = (ar != null);                           
            }
            else
            {
                IssueUIClosed();
            }
            return ret;
        } 

        /// <summary>
        /// Runs when the hosted control finishes unloading. On failure the window stays hosted and
        /// the issue stays open. The null check stops a second close if the handler has already
        /// cleared m_PWCtrl.
        /// </summary>
        private void PWCtrl_UnloadEvent(object sender, QuaneVelEventActionBaseArgs e)
        {
            if (e.Success)
            {
                if (m_PWCtrl != null)
                {
                    m_PWCtrl.UnloadEvent -= new EventHandler<QuaneVelEventActionBaseArgs>(PWCtrl_UnloadEvent);
                    panelUI.Controls.Remove(m_PWCtrl as Control);
                    m_PWCtrl = null;

                    // The state is set before IssueUIClosed so that whatever reacts to the close
                    // already sees the Changed state.
                    this.Issue.State = enumIssueState.Changed;
                    this.IssueUIClosed();
                }
            }
        }

        /// <summary>
        /// Starts the same unload as CloseIssue but ignores the result. The close finishes in
        /// PWCtrl_UnloadEvent.
        /// </summary>
        private void btClose_Click(object sender, EventArgs e)
        {
            if (m_PWCtrl != null)
            {
                IAsyncResult ar = m_PWCtrl.BeginUnload(clsGuid.GetGuid(false), null, null);
            }
        }

        /// <summary>
        /// Builds one context menu from two queries, ProjectNode first and DeviceScan second, so
        /// the ProjectNode entries come first. A null IAsyncResult or an empty list just adds
        /// nothing.
        /// </summary>
        private void btSelect_Click(object sender, EventArgs e)
        {
            ContextMenu cm = new ContextMenu();

            ReadOnlyCollection<QuaneVelMenuItem> menuItems = null;
            QuaneVelMenuItem mi = null;
            MenuItem menu;

            IAsyncResult ar = null;
            ar = this.Issue.Node.ProjectNode.BeginGetMenu(QuaneVelEnumMenuTyp.ProjectNode, null, null);
            if (ar != null) menuItems = this.Issue.Node.ProjectNode.EndGetMenu(ar);

            if (menuItems != null && menuItems.Count > 0)
            {
                // Maps each descriptor Id to its MenuItem so that children nest under their
                // parent. A child is attached only if its parent came earlier in the list. For
                // example, A with no parent and then B with parent A gives a top-level A with B as
                // its submenu.
                System.Collections.Hashtable ht = new System.Collections.Hashtable();
                for (int i = 0; i < menuItems.Count; i++)
                {
                    mi = menuItems[i];
                    menu = new MenuItem(mi.Caption);
                    menu.Checked = mi.Checked;
                    menu.Enabled = mi.Enabled;
                    menu.Tag = mi;
                    menu.Click += new EventHandler(DTMMenu_Click);
                    // If the parent has not been seen yet, the item is left out of the menu but is
                    // still registered, so its own children can still attach to it.
                    if (mi.Parent == null) cm.MenuItems.Add(menu);
                    else if (ht.ContainsKey((mi.Parent as IQuaneVelDescriptor).Id)) (ht[(mi.Parent as IQuaneVelDescriptor).Id] as MenuItem).MenuItems.Add(menu);
                    ht.Add((mi as IQuaneVelDescriptor).Id, menu);
                }
            }

            menuItems = null;
            ar = this.Issue.Node.ProjectNode.BeginGetMenu(QuaneVelEnumMenuTyp.DeviceScan, null, null);
            if (ar != null) menuItems = this.Issue.Node.ProjectNode.EndGetMenu(ar);
            if (menuItems != null && menuItems.Count > 0)
            {
                // A separate table per query means a parent in one list never collects children
                // from the other list.
                System.Collections.Hashtable ht = new System.Collections.Hashtable();
                for (int i = 0; i < menuItems.Count; i++)
                {
                    mi = menuItems[i];
                    menu = new MenuItem(mi.Caption);
                    menu.Checked = mi.Checked;
                    menu.Enabled = mi.Enabled;
                    menu.Tag = mi;
                    menu.Click += new EventHandler(DTMMenu_Click);
                    if (mi.Parent == null) cm.MenuItems.Add(menu);
                    else if (ht.ContainsKey((mi.Parent as IQuaneVelDescriptor).Id)) (ht[(mi.Parent as IQuaneVelDescriptor).Id] as MenuItem).MenuItems.Add(menu);
                    ht.Add((mi as IQuaneVelDescriptor).Id, menu);
                }
            }

            cm.Show(this, btSelect.Location);


        }


        /// <summary>
        /// The clicked item's Tag holds its QuaneVelMenuItem. Items with a UI get a hosted window
        /// control, and the others start an action.
        /// </summary>
        private void DTMMenu_Click(object sender, EventArgs e)
        {
            QuaneVelMenuItem mi = (sender as MenuItem).Tag as QuaneVelMenuItem;
            if (mi != null)
            {
                if (mi.HasUi)
                {
                    IQuaneVelUIKernel k = Addin.UIKernel;
                    if (k != null)
                    {
                        // If no control comes back, the select panel stays visible and nothing
                        // changes.
                        IAsyncResult ar = k.BeginGetWindowControl(this.Issue.Node.ProjectNode, mi.UiTyp, mi.UiTypInfo, null, null);
                        if (ar != null) m_PWCtrl = k.EndGetWindowControl(ar);
                        if (m_PWCtrl != null)
                        {
                            UserControl uc = m_PWCtrl as UserControl;
                            // Swaps the select panel for the hosted window and the Done bar. The
                            // unload handler is attached before the control is added, so any later
                            // close can be tracked.
                            panelSelectUI.Visible = false;
                            buttonBar.Visible = true;

                            panelUI.Visible = true;
                            m_PWCtrl.UnloadEvent += new EventHandler<PWID.EventArgs.QuaneVelEventActionBaseArgs>(PWCtrl_UnloadEvent);
                            uc.Dock = DockStyle.Fill;
                            panelUI.Controls.Add(uc);
                        }
                    }

                }
                else
                {
                    // The UI kernel must implement IQuaneVelUIKernelAction here.
                    IQuaneVelUIKernelAction k = (IQuaneVelUIKernelAction)Addin.UIKernel;
                    // The action is started with a new GUID, and its result is not awaited. The
                    // issue is marked Changed right away.
                    k.BeginDoProjectNodeAction(clsGuid.GetGuid(false), 
                                               this.Issue.Node.ProjectNode, 
                                               mi.UiTyp, 
                                               mi.UiTypInfo, 
                                               true, null, null);
                    this.Issue.State = enumIssueState.Changed;
                }
            }
        }

    }
}
