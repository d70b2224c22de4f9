using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using Microsoft.Win32;
using PWBO;
using PWID.Classes;
using PWID.Enumerations;
using PWID.EventArgs;
using PWID.Interfaces;
using PWID.Intern.Interfaces;
using PWUtil5;

namespace QuaneVelFrame
{
    /// <summary>
    /// The main window: creates the kernel, loads the registered add-ins, builds the menus from them and
    /// hosts their windows as tabs. The kernel, add-ins and windows reach it through IQuaneVelUIKernel.
    /// </summary>
    public partial class frmMain : Form, IQuaneVelUIKernel, IQuaneVelUIKernelInt, IQuaneVelUIKernelAction, IQuaneVelGUIThreadInvoker
    {
        private readonly string[] m_Args;
        private clsPWBO m_PWBO;
        private readonly List<IQuaneVelAddinKernel> m_Addins = new List<IQuaneVelAddinKernel>();
        private readonly List<frmWindow> m_Windows = new List<frmWindow>();
        private readonly MenuStrip m_Menu = new MenuStrip();
        private readonly ToolStripMenuItem m_File = new ToolStripMenuItem("&File");
        private readonly ToolStripMenuItem m_Tools = new ToolStripMenuItem("&Tools");
        private readonly ToolStripMenuItem m_View = new ToolStripMenuItem("&View");
        private readonly ToolStripMenuItem m_Help = new ToolStripMenuItem("&Help");
        private readonly TabControl m_Tabs = new TabControl { Dock = DockStyle.Fill, AllowDrop = true };
        private readonly StatusStrip m_Status = new StatusStrip();
        private readonly ToolStripStatusLabel m_StatusText = new ToolStripStatusLabel("Starting ...");
        private bool m_Terminated;

        public frmMain(string[] args)
        {
            m_Args = args;
            Text = QuaneVel.PWVersion.CPRODUCT;
            Size = new System.Drawing.Size(1024, 768);
            m_File.DropDownItems.Add("&New", null, (s, e) => ProjectAction(a => a.BeginNewProject(clsGuid.GetGuid(false), "", QuaneVelEnumSaveMode.AskForSave, ProjectDone, null)));
            m_File.DropDownItems.Add("&Open ...", null, (s, e) => ProjectAction(a => a.BeginOpenProject(clsGuid.GetGuid(false), "", QuaneVelEnumSaveMode.AskForSave, ProjectDone, null)));
            m_File.DropDownItems.Add("&Save", null, (s, e) => ProjectAction(a => a.BeginSaveProject(clsGuid.GetGuid(false), m_PWBO.Project.Name, false, ProjectDone, null)));
            m_File.DropDownItems.Add("Save &as ...", null, (s, e) => ProjectAction(a => a.BeginSaveProject(clsGuid.GetGuid(false), "", false, ProjectDone, null)));
            m_File.DropDownItems.Add(new ToolStripSeparator());
            m_File.DropDownItems.Add("Open &template ...", null, (s, e) => ProjectAction(a => a.BeginOpenTemplate(clsGuid.GetGuid(false), "", QuaneVelEnumSaveMode.AskForSave, ProjectDone, null)));
            m_File.DropDownItems.Add("Save t&emplate ...", null, (s, e) => ProjectAction(a => a.BeginSaveTemplate(clsGuid.GetGuid(false), "", ProjectDone, null)));
            m_File.DropDownItems.Add(new ToolStripSeparator());
            m_File.DropDownItems.Add("E&xit", null, (s, e) => Close());
            m_File.Enabled = false;
            m_Menu.Items.AddRange(new ToolStripItem[] { m_File, m_View, m_Tools, m_Help });
            m_Status.Items.Add(m_StatusText);
            // While a node is dragged, the tab under the cursor comes to the front, so it can be dropped into another add-in's window.
            m_Tabs.DragOver += (s, e) => { for (int i = 0; i < m_Tabs.TabCount; i++) if (m_Tabs.GetTabRect(i).Contains(m_Tabs.PointToClient(new System.Drawing.Point(e.X, e.Y)))) m_Tabs.SelectedIndex = i; };
            Controls.Add(m_Tabs);
            Controls.Add(m_Status);
            Controls.Add(m_Menu);
            MainMenuStrip = m_Menu;
            m_SystemInformation = new clsSystemInformation();
            m_ProgramParameter = new clsProgramParameter(this);
        }

        internal StatusStrip StatusBar => m_Status;

        protected override void OnShown(EventArgs e)
        {
            base.OnShown(e);
            m_PWBO = new clsPWBO();
            m_PWBO.BeginInitialise(this, KernelInitialised, null);
        }

        /// <summary>
        /// Runs on the kernel's worker thread once it is up: loads the add-ins, builds the menus, raises
        /// InitialiseFinishedEvent and opens what the command line names.
        /// </summary>
        private void KernelInitialised(IAsyncResult ar)
        {
            bool ok;
            string error = "The kernel did not start (see its messages).";
            try { ok = m_PWBO.EndInitialise(ar); }
            catch (Exception ex) { error = ex.Message; ok = false; }
            if (!ok)
            {
                // The main window stays, without the kernel's functions, and says why.
                m_PWBO = null;
                BeginInvoke((MethodInvoker)delegate { m_StatusText.Text = error; });
                BeginShowMessageBox(clsGuid.GetGuid(false), null, error, Text, QuaneVelEnumMessageTypes.vbCritical, null, null);
                return;
            }
            LoadAddins();
            Invoke((MethodInvoker)delegate
            {
                m_File.Enabled = true;
                BuildMenu(QuaneVelEnumMenuTyp.Main, m_Tools);
                BuildMenu(QuaneVelEnumMenuTyp.View, m_View);
                BuildHelpMenu();
                m_StatusText.Text = m_PWBO.UserName;
            });
            // A handler that fails (e.g. a window that can't be created) is reported; the start goes on.
            foreach (EventHandler<QuaneVelEventBaseArgs> h in InitialiseFinishedEvent?.GetInvocationList() ?? new Delegate[0])
                try { h(this, new QuaneVelEventBaseArgs()); } catch (Exception ex) { BeginShowMessageBox(clsGuid.GetGuid(false), m_PWBO, ex.GetBaseException().Message, Text, QuaneVelEnumMessageTypes.vbCritical, null, null); }
            // A switch is "/" and a name, maybe with "=value" (/INITDB, /TEMPLATE=..); an absolute path is a file.
            string file = m_Args.FirstOrDefault(a => !System.Text.RegularExpressions.Regex.IsMatch(a, @"^/\w+(=|$)"));
            string template = m_Args.Where(a => a.ToUpper().StartsWith("/TEMPLATE=")).Select(a => a.Substring(10)).FirstOrDefault();
            if (file != null) m_PWBO.BeginOpenProject(clsGuid.GetGuid(false), Path.GetFullPath(file), QuaneVelEnumSaveMode.AskForSave, ProjectDone, null);
            else if (template != null) m_PWBO.BeginOpenTemplate(clsGuid.GetGuid(false), Path.GetFullPath(template), QuaneVelEnumSaveMode.AskForSave, ProjectDone, null);
        }

        /// <summary>
        /// Every key under PWADDIN names one add-in by PATH and OBJECT, as the kernel's device objects.
        /// /EXCLUSIVEADDIN with /ADDIN=id loads that one only.
        /// </summary>
        private void LoadAddins()
        {
            string exclusive = m_Args.Any(a => a.ToUpper() == "/EXCLUSIVEADDIN") ? m_Args.Where(a => a.ToUpper().StartsWith("/ADDIN=")).Select(a => a.Substring(7)).FirstOrDefault() : null;
            RegistryKey key = Registry.LocalMachine.OpenSubKey(m_SystemInformation.LocalMachineRegistryPath + "PWADDIN");
            if (key == null) return;
            foreach (string id in key.GetSubKeyNames())
            {
                if (exclusive != null && !string.Equals(id, exclusive, StringComparison.OrdinalIgnoreCase)) continue;
                try
                {
                    RegistryKey sub = key.OpenSubKey(id);
                    string dll = Convert.ToString(sub.GetValue("PATH", "")).Replace("$(QuaneVelPath)", m_SystemInformation.Path);
                    string obj = Convert.ToString(sub.GetValue("OBJECT", ""));
                    Assembly asm = Assembly.LoadFrom(dll);
                    IQuaneVelAddinKernel addin = (IQuaneVelAddinKernel)asm.CreateInstance(asm.GetName().Name + "." + obj);
                    if (addin.EndInitialise(addin.BeginInitialise(this, null, null)))
                    {
                        addin.EndSetLanguage(addin.BeginSetLanguage(Language, null, null));
                        addin.MenuChangedEvent += Addin_MenuChanged;
                        lock (m_Addins) m_Addins.Add(addin);
                    }
                }
                catch (Exception ex)
                {
                    IQuaneVelErrorHandler err = m_PWBO;
                    err.EndAdd(err.BeginAdd(clsGuid.GetGuid(false), m_PWBO, "PWADDIN\\" + id + ": " + ex.Message, null, null));
                }
            }
        }

        private void Addin_MenuChanged(object sender, QuaneVelEventMenuChangedArgs e)
        {
            BeginInvoke((MethodInvoker)delegate
            {
                if (e.Typ == QuaneVelEnumMenuTyp.Main) BuildMenu(QuaneVelEnumMenuTyp.Main, m_Tools);
                else if (e.Typ == QuaneVelEnumMenuTyp.View) BuildMenu(QuaneVelEnumMenuTyp.View, m_View);
            });
        }

        /// <summary>
        /// Collects the entries every add-in gives for the menu type; items with a Parent hang below it.
        /// </summary>
        private List<ToolStripItem> MenuItems(QuaneVelEnumMenuTyp typ, IQuaneVelProjectNode node)
        {
            List<ToolStripItem> items = new List<ToolStripItem>();
            foreach (IQuaneVelAddinKernel addin in AddinList())
            {
                ReadOnlyCollection<QuaneVelMenuItem> menu = null;
                try { menu = addin.EndGetMenu(addin.BeginGetMenu(typ, node, null, null)); } catch (Exception) { }
                if (menu == null) continue;
                Dictionary<QuaneVelMenuItem, ToolStripMenuItem> map = new Dictionary<QuaneVelMenuItem, ToolStripMenuItem>();
                foreach (QuaneVelMenuItem mi in menu)
                {
                    QuaneVelMenuItem m = mi;
                    IQuaneVelAddinKernel a = addin;
                    ToolStripMenuItem t = new ToolStripMenuItem(m.Caption, m.Icon?.ToBitmap()) { Checked = m.Checked, Enabled = m.Enabled };
                    t.Click += (s, e) => StartMenuItem(a, m);
                    map[m] = t;
                    if (m.Parent != null && map.ContainsKey(m.Parent)) map[m.Parent].DropDownItems.Add(t); else items.Add(t);
                }
            }
            return items;
        }

        private void BuildMenu(QuaneVelEnumMenuTyp typ, ToolStripMenuItem top)
        {
            top.DropDownItems.Clear();
            top.DropDownItems.AddRange(MenuItems(typ, null).ToArray());
            // The user options page (roles, passwords) of the kernel's user authentication, for the administrator only.
            if (top == m_Tools && m_PWBO.UserRole >= QuaneVelEnumUserRole.Administrator) top.DropDownItems.Add("&User administration ...", null, (s, e) => BeginShowModalWindow(clsGuid.GetGuid(false), (IQuaneVelDescriptor)m_PWBO.UserAuthentication, QuaneVelEnumUserinterfaceType.Options, "", null, null, null));
        }

        /// <summary>
        /// An entry with its own UI is shown by the frame; any other starts the add-in's function.
        /// </summary>
        private void StartMenuItem(IQuaneVelAddinKernel addin, QuaneVelMenuItem item)
        {
            if (item.HasUi && addin is IQuaneVelControlInformation)
                BeginShowWindow(clsGuid.GetGuid(false), addin, item.UiTyp, item.UiTypInfo, null, null);
            else
                addin.BeginStartApplication(item.UiTyp, item.UiTypInfo, null, null);
        }

        private void BuildHelpMenu()
        {
            m_Help.DropDownItems.Clear();
            foreach (IQuaneVelAddinKernel addin in AddinList())
            {
                IQuaneVelAddinKernel a = addin;
                // Only add-ins that name an About page get an entry.
                if (!(a is IQuaneVelControlInformation ci) || ci.EndGetUserInterfaceInfo(ci.BeginGetUserInterfaceInfo(QuaneVelEnumUserinterfaceType.About, "", null, null)) == null) continue;
                m_Help.DropDownItems.Add("About " + ((IQuaneVelInfomation)a).Name, null, (s, e) => BeginShowModalWindow(clsGuid.GetGuid(false), a, QuaneVelEnumUserinterfaceType.About, "", null, null, null));
            }
        }

        private List<IQuaneVelAddinKernel> AddinList()
        {
            lock (m_Addins) return new List<IQuaneVelAddinKernel>(m_Addins);
        }

        /// <summary>
        /// Project actions run on the kernel's threads; the GUI thread never waits for them, since they
        /// call back into it (file dialogs, save prompt, progress).
        /// </summary>
        private void ProjectAction(Func<IQuaneVelAction, IAsyncResult> begin)
        {
            begin(m_PWBO.Action);
        }

        private void ProjectDone(IAsyncResult ar)
        {
            try { AsyncResultFactory.EndAction(ar); }
            catch (Exception ex) { BeginShowMessageBox(clsGuid.GetGuid(false), m_PWBO, ex.Message, Text, QuaneVelEnumMessageTypes.vbCritical, null, null); }
            BeginInvoke((MethodInvoker)delegate { Text = QuaneVel.PWVersion.CPRODUCT + " - " + Path.GetFileName(m_PWBO.Project.Name); });
        }

        /// <summary>
        /// Closing asks PrepareUIKernelUnload and the kernel's save prompt (a new project with the save
        /// prompt), then unloads the add-ins and the windows left and terminates the kernel.
        /// </summary>
        protected override void OnFormClosing(FormClosingEventArgs e)
        {
            base.OnFormClosing(e);
            if (m_Terminated || m_PWBO == null) return;
            e.Cancel = true;
            QuaneVelEventCancelBaseArgs args = new QuaneVelEventCancelBaseArgs();
            PrepareUIKernelUnload?.Invoke(this, args);
            if (args.Cancel) return;
            ThreadPool.QueueUserWorkItem(delegate
            {
                if (m_PWBO.Project != null && !m_PWBO.EndNewProject(m_PWBO.BeginNewProject(clsGuid.GetGuid(false), "", QuaneVelEnumSaveMode.AskForSave, null, null))) return;
                // The add-ins first: they save which of their windows are open (and close them).
                foreach (IQuaneVelAddinKernel a in AddinList())
                {
                    try { a.EndUnload(a.BeginUnload(null, null)); } catch (Exception) { }
                }
                foreach (frmWindow w in WindowList()) if (!w.EndUnload(w.BeginUnload(clsGuid.GetGuid(false), null, null))) return;
                m_PWBO.EndTerminate(m_PWBO.BeginTerminate(null, null));
                BeginInvoke((MethodInvoker)delegate { m_Terminated = true; Close(); });
            });
        }
    }
}
