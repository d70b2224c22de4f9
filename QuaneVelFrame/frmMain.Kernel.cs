using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using PWID.Classes;
using PWID.Enumerations;
using PWID.EventArgs;
using PWID.Interfaces;
using PWID.Intern.Interfaces;
using PWUtil5;

namespace QuaneVelFrame
{
    /// <summary>
    /// IQuaneVelUIKernel: windows, message boxes, progress and context menus for the kernel and the add-ins.
    /// Window work runs off the GUI thread and enters it through Invoke, so callers may wait on End.
    /// The frame is a descriptor too: the source of its own windows, such as its help.
    /// </summary>
    public partial class frmMain : IQuaneVelDescriptor
    {
        private readonly clsSystemInformation m_SystemInformation;
        private readonly clsProgramParameter m_ProgramParameter;
        private readonly string m_Id = clsGuid.GetGuid(false);

        public string Id => m_Id;
        public QuaneVelEnumObjectTyp ObjectTyp => QuaneVelEnumObjectTyp.UI;
        public string Version => QuaneVel.PWVersion.CVERSION;

        public IQuaneVelKernel QuaneVelKernel => m_PWBO;
        public IQuaneVelSystemInformation SystemInformation => m_SystemInformation;
        public IQuaneVelGUIThreadInvoker GUIThreadInvoker => this;
        public IQuaneVelProgramParameter ProgramParameter => m_ProgramParameter;
        public int Language => m_SystemInformation.Language;
        public ReadOnlyCollection<IQuaneVelWindow> WindowCollection => WindowList().Cast<IQuaneVelWindow>().ToList().AsReadOnly();
        public ReadOnlyCollection<IQuaneVelAddinKernel> AddinCollection => AddinList().AsReadOnly();
        public IQuaneVelWindow GetWindow(string id) => WindowList().FirstOrDefault(w => w.Id == id);
        public IQuaneVelAddinKernel GetAddin(string id) => AddinList().FirstOrDefault(a => a.Id == id);

        public event EventHandler<QuaneVelEventBaseArgs> InitialiseFinishedEvent;
        public event EventHandler<QuaneVelEventWindowArgs> WindowLoadEvent;
        public event EventHandler<QuaneVelEventShowWindowValidArgs> ShowWindowValidEvent;
        public event EventHandler<QuaneVelEventShowWindowValidArgs> ShowModalWindowValidEvent;
        public event EventHandler<QuaneVelEventShowMessageBoxValidArgs> ShowMessageBoxValidEvent;
        public event EventHandler<QuaneVelEventProgressArgs> ProgressEvent;
        public event EventHandler<QuaneVelEventSetExternalProgressWindowArgs> SetExternalProgressWindow;
        public event EventHandler<QuaneVelEventCancelBaseArgs> PrepareUIKernelUnload;

        internal List<frmWindow> WindowList()
        {
            lock (m_Windows) return new List<frmWindow>(m_Windows);
        }

        internal void RemoveWindow(frmWindow w)
        {
            lock (m_Windows) m_Windows.Remove(w);
            // Mono moves the focus out of a removed page through the tabs, which fails on the last one.
            if (w.Page != null) { m_Tabs.Select(); m_Tabs.TabPages.Remove(w.Page); w.Page.Dispose(); }
            // Mono loses a Close of a dialog that has another open over it; its result ends it once that one has ended.
            if (w.Dialog != null) { w.Dialog.DialogResult = DialogResult.Cancel; w.Dialog.Close(); }
            if (!w.Modal) w.Dispose();
        }

        private static IAsyncResult Run<T>(AsyncCallback callback, object state, Func<T> work)
        {
            AsyncResult<T> ar = new AsyncResult<T>(callback, state);
            ThreadPool.QueueUserWorkItem(delegate
            {
                T result;
                try { result = work(); }
                catch (Exception ex) { ar.SetAsCompleted(ex, false); return; }
                ar.SetAsCompleted(result, false);
            });
            return ar;
        }

        /// <summary>
        /// The control an add-in names: "path|full type name", a full type name or a class name in the
        /// source's assembly.
        /// </summary>
        private static Type ControlType(object source, string name)
        {
            Assembly asm = source.GetType().Assembly;
            int i = name.IndexOf('|');
            if (i >= 0) { asm = Assembly.LoadFrom(name.Substring(0, i)); name = name.Substring(i + 1); }
            return asm.GetType(name) ?? asm.GetType(asm.GetName().Name + "." + name) ?? asm.GetTypes().First(t => t.Name == name);
        }

        /// <summary>
        /// Creates the window for the source's control (asked from the source, or given) and initialises
        /// the control; null when there is none or it refuses.
        /// </summary>
        private frmWindow CreateWindow(string invokeid, IQuaneVelDescriptor source, QuaneVelEnumUserinterfaceType typ, string typinfo,
            EventHandler<QuaneVelEventWindowArgs> loaded, IQuaneVelControl control, bool modal, bool progress)
        {
            if (control == null && !progress)
            {
                if (source is IQuaneVelControlInformation ci)
                {
                    QuaneVelUserInterfaceInformation info = ci.EndGetUserInterfaceInfo(ci.BeginGetUserInterfaceInfo(typ, typinfo, null, null));
                    if (info == null) return null;
                    Type t = ControlType(source, info.Control);
                    control = (IQuaneVelControl)Invoke(new Func<object>(() => Activator.CreateInstance(t)));
                }
                else if (source is IQuaneVelProjectNodeInt pn)
                {
                    control = pn.EndGetWindowControl(pn.BeginGetWindowControl(typ, typinfo, null, null));
                }
                if (control == null) return null;
            }
            frmWindow w = (frmWindow)Invoke(new Func<frmWindow>(() => new frmWindow(this, source, typ, typinfo, (Control)control) { Modal = modal, Text = (source as IQuaneVelProcessInformation)?.WindowTitle ?? (source as IQuaneVelInfomation)?.Name ?? "" }));
            lock (m_Windows) m_Windows.Add(w);
            if (control != null && !control.EndInitialise((IAsyncResult)Invoke(new Func<IAsyncResult>(() => control.BeginInitialise(w, source, typ, typinfo, null, null)))))
            {
                Invoke((MethodInvoker)(() => RemoveWindow(w)));
                return null;
            }
            QuaneVelEventWindowArgs args = new QuaneVelEventWindowArgs(invokeid, w);
            w.LoadedEvent += (s, e) =>
            {
                if (loaded != null) ThreadPool.QueueUserWorkItem(delegate { loaded(this, args); });
                WindowLoadEvent?.Invoke(this, args);
            };
            return w;
        }

        /// <summary>
        /// Shows the window as a tab, or as a dialog when modal (fixed border when dialog); the result is
        /// the window id, "" when nothing was shown. A modal window's result comes when it is closed.
        /// </summary>
        private string ShowWindow(string invokeid, IQuaneVelDescriptor source, QuaneVelEnumUserinterfaceType typ, string typinfo,
            EventHandler<QuaneVelEventWindowArgs> loaded, IQuaneVelControl control, bool modal, bool progress, bool dialog = false)
        {
            QuaneVelEventShowWindowValidArgs valid = new QuaneVelEventShowWindowValidArgs(invokeid, source, typ, typinfo);
            (modal ? ShowModalWindowValidEvent : ShowWindowValidEvent)?.Invoke(this, valid);
            if (valid.Cancel) return "";
            if (source == this && typ == QuaneVelEnumUserinterfaceType.ShowHelp) return ShowHelp();
            frmWindow w = CreateWindow(invokeid, source, typ, typinfo, loaded, control, modal, progress);
            if (w == null) return "";
            w.Dock = DockStyle.Fill;
            if (modal)
            {
                Invoke((MethodInvoker)delegate
                {
                    w.Dialog = new Form { Text = w.Text, ClientSize = w.Size, StartPosition = FormStartPosition.CenterParent,
                        FormBorderStyle = dialog ? FormBorderStyle.FixedDialog : FormBorderStyle.Sizable };
                    w.Dialog.Controls.Add(w);
                    w.Dialog.FormClosing += w.Dialog_FormClosing;
                    w.Dialog.ShowDialog(this);
                    w.Dialog.Dispose();
                });
                w.Dispose();
            }
            else
            {
                Invoke((MethodInvoker)delegate
                {
                    w.Page = new TabPage(w.Text);
                    w.Page.Controls.Add(w);
                    m_Tabs.TabPages.Add(w.Page);
                    m_Tabs.SelectedTab = w.Page;
                    w.Show();
                });
            }
            return w.Id;
        }

        /// <summary>
        /// Opens the help file that the frame's language names, in its folder, or says that it is missing; the
        /// message is not waited for, as the caller may wait on the GUI thread. No window: the result is "".
        /// </summary>
        private string ShowHelp()
        {
            clsLanguage language = new clsLanguage(m_SystemInformation, "PWBOLNG", "PWHLPGER.CHM");
            language.SetLanguageLcid(Language, false);
            string helpfile = Path.Combine(m_SystemInformation.Path, language.HelpFile);
            if (File.Exists(helpfile))
            {
                try { Process.Start(helpfile); } catch (Exception) { }
            }
            else BeginShowMessageBox(clsGuid.GetGuid(false), this, "Helpfile <" + helpfile + "> not found.", QuaneVel.PWVersion.CPRODUCT, QuaneVelEnumMessageTypes.Ok, null, null);
            return "";
        }

        public IAsyncResult BeginShowWindow(string invokeid, IQuaneVelDescriptor source, QuaneVelEnumUserinterfaceType typ, string typinfo, AsyncCallback callback, object state)
            => Run(callback, state, () => ShowWindow(invokeid, source, typ, typinfo, null, null, false, false));
        public IAsyncResult BeginShowWindow(string invokeid, IQuaneVelDescriptor source, QuaneVelEnumUserinterfaceType typ, string typinfo, IQuaneVelControl control, AsyncCallback callback, object state)
            => Run(callback, state, () => ShowWindow(invokeid, source, typ, typinfo, null, control, false, false));
        public string EndShowWindow(IAsyncResult asyncResult) => AsyncResultFactory.EndActionString(asyncResult);

        public IAsyncResult BeginShowModalWindow(string invokeid, IQuaneVelDescriptor source, QuaneVelEnumUserinterfaceType typ, string typinfo, EventHandler<QuaneVelEventWindowArgs> loaded, AsyncCallback callback, object state)
            => Run(callback, state, () => ShowWindow(invokeid, source, typ, typinfo, loaded, null, true, false));
        public IAsyncResult BeginShowModalWindow(string invokeid, IQuaneVelDescriptor source, QuaneVelEnumUserinterfaceType typ, string typinfo, EventHandler<QuaneVelEventWindowArgs> loaded, IQuaneVelControl control, bool dialog, AsyncCallback callback, object state)
            => Run(callback, state, () => ShowWindow(invokeid, source, typ, typinfo, loaded, control, true, false, dialog));
        public string EndShowModalWindow(IAsyncResult asyncResult) => AsyncResultFactory.EndActionString(asyncResult);

        /// <summary>
        /// The window around the source's control, not hosted: the caller places the control itself.
        /// </summary>
        public IAsyncResult BeginGetWindowControl(IQuaneVelDescriptor source, QuaneVelEnumUserinterfaceType typ, string typinfo, AsyncCallback callback, object state)
            => Run<IQuaneVelWindow>(callback, state, () => CreateWindow(clsGuid.GetGuid(false), source, typ, typinfo, null, null, false, false));
        public IQuaneVelWindow EndGetWindowControl(IAsyncResult asyncResult) => AsyncResultFactory.EndAction<IQuaneVelWindow>(asyncResult);

        /// <summary>
        /// The modal progress window; an add-in may supply its own through SetExternalProgressWindow.
        /// </summary>
        public IAsyncResult BeginShowProgressWindow(string invokeid, IQuaneVelDescriptor source, string title, EventHandler<QuaneVelEventWindowArgs> loaded, AsyncCallback callback, object state)
        {
            return Run(callback, state, () =>
            {
                QuaneVelEventSetExternalProgressWindowArgs ext = new QuaneVelEventSetExternalProgressWindowArgs(invokeid, source, title, loaded);
                SetExternalProgressWindow?.Invoke(this, ext);
                // The add-in's own progress window is shown as the frame's would be: its show calls the loaded callback.
                if (ext.Handled) return ext.ProgressWindow != null && ext.ProgressWindow.EndShow(ext.ProgressWindow.BeginShow(invokeid, null, null)) ? ext.ProgressWindow.Id : "";
                return ShowWindow(invokeid, source, QuaneVelEnumUserinterfaceType.None, title, loaded, null, true, true);
            });
        }
        public string EndShowProgressWindow(IAsyncResult asyncResult) => AsyncResultFactory.EndActionString(asyncResult);

        public IAsyncResult BeginShowNonModalProgressWindow(string invokeid, IQuaneVelDescriptor source, string caption, AsyncCallback callback, object state)
            => Run(callback, state, () => ShowWindow(invokeid, source, QuaneVelEnumUserinterfaceType.None, caption, null, null, false, true));
        public string EndShowNonModalProgressWindow(IAsyncResult asyncResult) => AsyncResultFactory.EndActionString(asyncResult);

        /// <summary>
        /// A DTM's control handed over by the device object is hosted like an add-in window.
        /// </summary>
        public bool SetExternalControl(IQuaneVelProjectNode node, IQuaneVelControl control)
        {
            BeginShowExternal(node, control);
            return true;
        }

        private void BeginShowExternal(IQuaneVelProjectNode node, IQuaneVelControl control)
        {
            Run<string>(null, null, () => ShowWindow(clsGuid.GetGuid(false), node, QuaneVelEnumUserinterfaceType.None, "", null, control, false, false));
        }

        public IAsyncResult BeginShowMessageBox(string invokeid, IQuaneVelDescriptor source, string message, string title, QuaneVelEnumMessageTypes typ, AsyncCallback callback, object state)
        {
            return Run(callback, state, () =>
            {
                QuaneVelEventShowMessageBoxValidArgs valid = new QuaneVelEventShowMessageBoxValidArgs(invokeid, source, message, title, typ);
                ShowMessageBoxValidEvent?.Invoke(this, valid);
                if (valid.Cancel) return valid.MsgReturn;
                // The message types and returns carry the numbers of MessageBox's buttons, icons and results.
                int t = (int)typ;
                return (QuaneVelEnumMessageReturn)(int)Invoke(new Func<DialogResult>(() => MessageBox.Show(this, message, title,
                    (MessageBoxButtons)(t & 15), (MessageBoxIcon)(t & 240), (MessageBoxDefaultButton)(t & 768))));
            });
        }
        public QuaneVelEnumMessageReturn EndShowMessageBox(IAsyncResult asyncResult) => AsyncResultFactory.EndAction<QuaneVelEnumMessageReturn>(asyncResult);

        /// <summary>
        /// The context menu of a project node: its own entries as the node gives them (under their parents,
        /// "-" a separator), its additional entries, its reports under Print, then the add-ins' device and
        /// project tree entries.
        /// </summary>
        public IAsyncResult BeginShowDeviceMenu(string invokeid, IQuaneVelProjectNode node, AsyncCallback callback, object state)
        {
            return Run(callback, state, () =>
            {
                ReadOnlyCollection<QuaneVelMenuItem> own = NodeMenu(node, QuaneVelEnumMenuTyp.Device), additional = NodeMenu(node, QuaneVelEnumMenuTyp.DeviceAdditional), print = NodeMenu(node, QuaneVelEnumMenuTyp.Print);
                List<ToolStripItem> addins = MenuItems(QuaneVelEnumMenuTyp.Device, node);
                addins.AddRange(MenuItems(QuaneVelEnumMenuTyp.ProjectNavigationTreeProject, node));
                addins.AddRange(MenuItems(QuaneVelEnumMenuTyp.ProjectTree, node));
                Invoke((MethodInvoker)delegate
                {
                    ContextMenuStrip cm = new ContextMenuStrip();
                    AddNodeMenu(cm.Items, node, own, false);
                    if (additional.Count > 0 && cm.Items.Count > 0) cm.Items.Add(new ToolStripSeparator());
                    AddNodeMenu(cm.Items, node, additional, false);
                    ToolStripMenuItem printmenu = new ToolStripMenuItem("&Print");
                    AddNodeMenu(printmenu.DropDownItems, node, print, true);
                    if (print.Count > 0) cm.Items.Add(printmenu);
                    if (addins.Count > 0 && cm.Items.Count > 0) cm.Items.Add(new ToolStripSeparator());
                    cm.Items.AddRange(addins.ToArray());
                    cm.Show(Cursor.Position);
                });
                return true;
            });
        }

        private static ReadOnlyCollection<QuaneVelMenuItem> NodeMenu(IQuaneVelProjectNode node, QuaneVelEnumMenuTyp typ)
        {
            try { return node.EndGetMenu(node.BeginGetMenu(typ, null, null)) ?? new List<QuaneVelMenuItem>().AsReadOnly(); }
            catch (Exception) { return new List<QuaneVelMenuItem>().AsReadOnly(); }
        }

        /// <summary>
        /// A report opens the print window (PWID_UI_PRINTING, typinfo "report UI type|report typinfo", as a
        /// print the DTM starts); any other entry is the node's action. An entry with entries below only opens.
        /// </summary>
        private void AddNodeMenu(ToolStripItemCollection to, IQuaneVelProjectNode node, ReadOnlyCollection<QuaneVelMenuItem> menu, bool print)
        {
            Dictionary<QuaneVelMenuItem, ToolStripMenuItem> map = new Dictionary<QuaneVelMenuItem, ToolStripMenuItem>();
            foreach (QuaneVelMenuItem mi in menu)
            {
                QuaneVelMenuItem m = mi;
                ToolStripMenuItem t = m.Caption == "-" ? null : new ToolStripMenuItem(m.Caption, m.Icon?.ToBitmap()) { Checked = m.Checked, Enabled = m.Enabled };
                if (t != null)
                {
                    t.Click += (s, e) =>
                    {
                        if (t.HasDropDownItems) return;
                        if (print) BeginShowWindow(clsGuid.GetGuid(false), node, QuaneVelEnumUserinterfaceType.PWID_UI_PRINTING, (int)m.UiTyp + "|" + m.UiTypInfo, null, null);
                        else DoProjectNodeAction(clsGuid.GetGuid(false), node, m.UiTyp, m.UiTypInfo);
                    };
                    map[m] = t;
                }
                (m.Parent != null && map.ContainsKey(m.Parent) ? map[m.Parent].DropDownItems : to).Add(t ?? (ToolStripItem)new ToolStripSeparator());
            }
        }

        /// <summary>
        /// The plant node's menu is the menu of the project node it stands for.
        /// </summary>
        public IAsyncResult BeginShowPlantNodeMenu(string invokeid, IQuaneVelPlantNode node, AsyncCallback callback, object state)
        {
            if (node.ProjectNode != null) return BeginShowDeviceMenu(invokeid, node.ProjectNode, callback, state);
            return Run(callback, state, () => false);
        }

        /// <summary>
        /// Runs the load actions one after the other under a progress window.
        /// </summary>
        public IAsyncResult BeginStartAsyncAction(string invokeid, string title, ReadOnlyCollection<IQuaneVelAsyncActionProvider> providers, AsyncCallback callback, object state)
        {
            return Run(callback, state, () =>
            {
                bool ok = true;
                foreach (IQuaneVelAsyncActionProvider p in providers)
                {
                    ok = p.EndStartAction(p.BeginStartAction(null, null)) && ok;
                    ProgressEvent?.Invoke(this, new QuaneVelEventProgressArgs(invokeid, 100f * (providers.IndexOf(p) + 1) / providers.Count));
                }
                return ok;
            });
        }
        public bool EndStartAsyncAction(IAsyncResult asyncResult) => AsyncResultFactory.EndActionBool(asyncResult);
    }
}
