/*
 * Wraps one add-in control, or a progress label and bar when no control is given, so the main
 * window can host it as a tab or a modal dialog. Caption, progress and show requests may arrive
 * from any thread: each is queued to the GUI thread through the main window's BeginInvoke and
 * completes its async result there. Unloading runs on a pool thread. It asks UnloadValidEvent,
 * then the wrapped control, then removes the window from the main window and raises UnloadEvent. A
 * lock and the m_Unloaded flag make a second unload a no-op.
 */
using System;
using System.Threading;
using System.Windows.Forms;
using PWID.Enumerations;
using PWID.EventArgs;
using PWID.Interfaces;
using PWUtil5;

namespace QuaneVelFrame
{
    /// <summary>
    /// The frame's IQuaneVelWindow: a user control around an add-in's control (or a progress bar), shown as a
    /// tab of the main window, in a modal dialog, or handed to the caller (GetWindowControl).
    /// </summary>
    internal class frmWindow : UserControl, IQuaneVelWindow
    {
        private readonly frmMain m_Main;
        private readonly string m_Id = clsGuid.GetGuid(false);
        private readonly IQuaneVelDescriptor m_Source;
        private readonly QuaneVelEnumUserinterfaceType m_UiTyp;
        private readonly string m_UiTypInfo;
        /// <summary>
        /// Set only when the passed control implements IQuaneVelControl. Page, Modal and Dialog are
        /// assigned from outside this class.
        /// </summary>
        internal IQuaneVelControl QControl;
        internal TabPage Page;
        internal bool Modal;
        internal Form Dialog;
        /// <summary>
        /// Written only inside m_UnloadLock in BeginUnload. Dialog_FormClosing reads it without the
        /// lock.
        /// </summary>
        private bool m_Unloaded;
        private readonly object m_UnloadLock = new object();
        private ProgressBar m_Progress;
        private Label m_State;

        public frmWindow(frmMain main, IQuaneVelDescriptor source, QuaneVelEnumUserinterfaceType typ, string typinfo, Control ctrl)
        {
            m_Main = main; m_Source = source; m_UiTyp = typ; m_UiTypInfo = typinfo;
            // A null control makes this a progress window, and WindowTyp then reports Progress
            // because m_Progress is set.
            if (ctrl == null)
            {
                m_State = new Label { Dock = DockStyle.Top, Height = 30 };
                m_Progress = new ProgressBar { Dock = DockStyle.Top };
                Controls.Add(m_Progress); Controls.Add(m_State);
                ClientSize = new System.Drawing.Size(400, 60);
            }
            else
            {
                QControl = ctrl as IQuaneVelControl;
                // Other controls keep the UserControl's default size and only fill it.
                if (QControl != null) ClientSize = QControl.StandardSize;
                ctrl.Dock = DockStyle.Fill;
                Controls.Add(ctrl);
            }
            // LoadedEvent is raised from the UserControl's Load, so it fires when the window is
            // first shown, not when it is constructed.
            Load += (s, e) => LoadedEvent?.Invoke(this, new QuaneVelEventBaseArgs());
        }

        /// <summary>
        /// Once an unload has succeeded, m_Unloaded is true, so any later close passes here
        /// unchanged. If the control refuses, the dialog simply stays open.
        /// </summary>
        internal void Dialog_FormClosing(object sender, FormClosingEventArgs e)
        {
            // Closing by the user goes through BeginUnload, so the control may refuse.
            if (!m_Unloaded && e.CloseReason == CloseReason.UserClosing)
            {
                e.Cancel = true;
                BeginUnload(clsGuid.GetGuid(false), null, null);
            }
        }

        public string Id => m_Id;
        /// <summary>
        /// The same instance reports ModalWindow or UI depending only on the Modal flag.
        /// </summary>
        public QuaneVelEnumObjectTyp ObjectTyp => Modal ? QuaneVelEnumObjectTyp.ModalWindow : QuaneVelEnumObjectTyp.UI;
        public string Version => QuaneVel.PWVersion.CVERSION;
        public string Caption => Text;
        public IQuaneVelDescriptor Source => m_Source;
        public QuaneVelEnumUserinterfaceType UiTyp => m_UiTyp;
        public string UiTypInfo => m_UiTypInfo;
        public QuaneVelEnumWindowTyp WindowTyp => m_Progress != null ? QuaneVelEnumWindowTyp.Progress : QuaneVelEnumWindowTyp.Workspace;

        public IAsyncResult BeginSetCaption(string invokeid, string caption, AsyncCallback callback, object state)
        {
            AsyncResult<bool> ar = new AsyncResult<bool>(callback, state);
            m_Main.BeginInvoke((MethodInvoker)delegate
            {
                // The caption is kept in three places: Caption reads Text, and the tab or dialog
                // mirrors it when present.
                Text = caption;
                if (Page != null) Page.Text = caption;
                if (Dialog != null) Dialog.Text = caption;
                SetCaptionEvent?.Invoke(this, new QuaneVelEventActionBaseArgs(invokeid, true, null));
                ar.SetAsCompleted(true, false);
            });
            return ar;
        }

        public bool EndSetCaption(IAsyncResult asyncResult) => AsyncResultFactory.EndActionBool(asyncResult);

        public IAsyncResult BeginProgress(float progress, string statetext, AsyncCallback callback, object state)
        {
            AsyncResultNoResult ar = new AsyncResultNoResult(callback, state);
            m_Main.BeginInvoke((MethodInvoker)delegate
            {
                // Progress is truncated and clamped to the bar's 0 to 100 range. For example, 42.9
                // shows 42, 150.7 shows 100 and -3.2 shows 0. Calls on a window with a control
                // change nothing but still complete.
                if (m_Progress != null) { m_Progress.Value = Math.Max(0, Math.Min(100, (int)progress)); m_State.Text = statetext; }
                ar.SetAsCompleted(null, false);
            });
            return ar;
        }

        public void EndProgress(IAsyncResult asyncResult) => AsyncResultFactory.EndAction(asyncResult);

        public IAsyncResult BeginShow(string invokeid, AsyncCallback callback, object state)
        {
            AsyncResult<bool> ar = new AsyncResult<bool>(callback, state);
            m_Main.BeginInvoke((MethodInvoker)delegate
            {
                // With neither a tab nor a dialog, only ShowEvent is raised and the result is
                // still true.
                if (Page != null) ((TabControl)Page.Parent).SelectedTab = Page; else Dialog?.Activate();
                ShowEvent?.Invoke(this, new QuaneVelEventActionBaseArgs(invokeid, true, null));
                ar.SetAsCompleted(true, false);
            });
            return ar;
        }

        public bool EndShow(IAsyncResult asyncResult) => AsyncResultFactory.EndActionBool(asyncResult);

        /// <summary>
        /// Asks UnloadValidEvent and the control, then closes the window and takes it out of the
        /// frame's window collection. Runs off the GUI thread, since the control may need it.
        /// </summary>
        public IAsyncResult BeginUnload(string invokeid, AsyncCallback callback, object state)
        {
            AsyncResult<bool> ar = new AsyncResult<bool>(callback, state);
            ThreadPool.QueueUserWorkItem(delegate
            {
                bool ok = true;
                try
                {
                    // Two unloads at once (an add-in closing its window while the frame closes it at Exit): the second waits and finds it done.
                    lock (m_UnloadLock)
                    {
                        // A second caller that waits on the lock finds m_Unloaded set, raises no
                        // events, and completes with ok still true.
                        if (!m_Unloaded)
                        {
                            QuaneVelEventCancelBaseArgs args = new QuaneVelEventCancelBaseArgs();
                            UnloadValidEvent?.Invoke(this, args);
                            ok = !args.Cancel;
                            // BeginUnload runs on the GUI thread through Invoke, while this pool
                            // thread blocks in EndUnload. That way the control can use the GUI
                            // thread during its unload.
                            if (ok && QControl != null) ok = QControl.EndUnload((IAsyncResult)m_Main.Invoke(new Func<IAsyncResult>(() => QControl.BeginUnload(null, null))));
                            if (ok)
                            {
                                // The flag is set before RemoveWindow, so a dialog close raised
                                // during removal is let through by Dialog_FormClosing.
                                m_Unloaded = true;
                                m_Main.Invoke((MethodInvoker)delegate { m_Main.RemoveWindow(this); });
                                UnloadEvent?.Invoke(this, new QuaneVelEventActionBaseArgs(invokeid, true, null));
                            }
                        }
                    }
                }
                catch (Exception ex) { ar.SetAsCompleted(ex, false); return; }
                // ok is false when UnloadValidEvent set Cancel or the control returned false, and
                // the window then stays open.
                ar.SetAsCompleted(ok, false);
            });
            return ar;
        }

        public bool EndUnload(IAsyncResult asyncResult) => AsyncResultFactory.EndActionBool(asyncResult);

        public event EventHandler<QuaneVelEventCancelBaseArgs> UnloadValidEvent;
        public event EventHandler<QuaneVelEventActionBaseArgs> UnloadEvent;
        public event EventHandler<QuaneVelEventBaseArgs> LoadedEvent;
        public event EventHandler<QuaneVelEventActionBaseArgs> SetCaptionEvent;
        public event EventHandler<QuaneVelEventActionBaseArgs> ShowEvent;
    }
}
