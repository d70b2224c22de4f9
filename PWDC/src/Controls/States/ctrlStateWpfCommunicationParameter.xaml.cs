/*
 * Hosts a Windows Forms window for the communication project node inside a WPF host element and
 * swaps it whenever a different interface type or info string is requested. SetDataContext and
 * ReactivateUI both go through ShowDefaultUi, which disconnects communication and then calls
 * ShowUi. ShowUi first closes any hosted window with CloseControl, which queues a close action
 * through Model.StartAction. The hosted window reference is shared with PWCtrl_UnloadEvent under
 * m_LockObject, and whichever call takes the non-null reference handles it. A successful unload
 * that comes from the window itself ends the state through OnStateDone.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Forms;
using PWBaseAddin.BaseClasses;
using PWBaseAddin.ActionClasses;
using PWID.Interfaces;
using PWID.EventArgs;
using PWID.Enumerations;
using PWDC.Classes;
using PWDC.Interfaces;

namespace PWDC.Controls.States
{
    /// <summary>
    /// Interaktionslogik für ctrlStateWpfCommunicationParameter.xaml
    /// </summary>
    public partial class ctrlStateWpfCommunicationParameter : ctrlStateWpf, IDtmUI
    {
        /// <summary>
        /// Read and cleared only under m_LockObject, so CloseControl and PWCtrl_UnloadEvent never
        /// both act on the same window.
        /// </summary>
        private IQuaneVelWindow m_PWCtrl;   //Element der currentState
        private object m_LockObject = new object();
        /// <summary>
        /// Null means nothing has been shown yet or the last ShowUi threw, so the next ShowUi call
        /// always compares unequal and rebuilds.
        /// </summary>
        private QuaneVelEnumUserinterfaceType? m_CurUiType = null;
        private string m_CurUiTypeInfo;
        /// <summary>
        /// Cached once per data context and read by ShowUi to choose between hosting the default
        /// window and showing the "no default UI" label.
        /// </summary>
        private bool m_HasEditUi;


        public ctrlStateWpfCommunicationParameter()
        {
            InitializeComponent();
        }

        protected override void SetDataContext()
        {
            StateMachine.Model.DisconnectCommunication();
            m_HasEditUi = clsModel.HasEditUi(StateMachine.Addin, Model.CommunicationProjectNode);
            // ShowDefaultUi disconnects communication again before it shows the window.
            ShowDefaultUi();
        }

        public override bool Terminate()
        {
            // The base result is ignored; termination succeeds only if the hosted window could be
            // closed.
            base.Terminate();

            return CloseControl();
        }

        public override void ReactivateUI()
        {
            // If the default interface with empty info is already current, this only disconnects
            // communication and returns true.
            ShowDefaultUi();
        }

        void PWCtrl_UnloadEvent(object sender, QuaneVelEventActionBaseArgs e)
        {
            IQuaneVelWindow pwWindow;
            // Failed unloads are ignored, and the window stays hosted and referenced.
            if (e.Success)
            {
                pwWindow = null;
                lock (m_LockObject)
                {
                    pwWindow = m_PWCtrl;
                    m_PWCtrl = null;
                }
                // Null means CloseControl already took the window, so an unload it triggers does
                // not end the state.
                if (pwWindow != null)
                {
                    pwWindow.UnloadEvent -= PWCtrl_UnloadEvent;
                    OnStateDone(e);
                }
            }
        }

        public bool CloseControl()
        {
            bool ret = false;
            List<clsBaseAction> actions;
            IQuaneVelWindow pwWindow = null;

            lock (m_LockObject)
            {
                pwWindow = m_PWCtrl;
                m_PWCtrl = null;
            }
            if (pwWindow != null)
            {
                actions = new List<clsBaseAction>();
                actions.Add(new clsActionCloseUI(StateMachine.Addin, pwWindow, false));
                pwWindow.UnloadEvent -= PWCtrl_UnloadEvent;
                // The handler was detached first, so any unload raised during this close does not
                // reach PWCtrl_UnloadEvent.
                ret = Model.StartAction(this.Addin.GetText(enumTextItem.UnloadWindow), actions);
                if (!ret)
                {
                    lock (m_LockObject)
                    {
                        // The reference is put back so a later CloseControl or ShowUi can try
                        // closing the same window again.
                        m_PWCtrl = pwWindow;
                    }
                }
            }
            else
            {
                // With no hosted window there is nothing to close, which counts as success.
                ret = true;
            }
            return ret;
        }

        public bool ShowDefaultUi()
        {
            StateMachine.Model.DisconnectCommunication();
            return this.ShowUi(QuaneVelEnumUserinterfaceType.DefaultUserinterface, "");
        }

        /// <summary>
        /// Does nothing and returns true when the requested type and info equal the current ones.
        /// Returns false when the old window refused to close or the new one failed.
        /// </summary>
        public bool ShowUi(QuaneVelEnumUserinterfaceType uitype, string uiinfo)
        {
            bool ret = true;
            bool abort = false;
            System.Windows.Forms.UserControl ctrl;

            // Example: if the current pair is (DefaultUserinterface, "") and the same pair is
            // requested, the whole block is skipped and true is returned.
            if ((m_CurUiType != uitype) || (m_CurUiTypeInfo != uiinfo))
            {
                // Cleared after the try/catch, so it is reset on both success and exception.
                StateMachine.MainUi.ControlInitializationActive = true;
                try
                {
                    abort = false;
                    hostWindowsForms.Visibility = System.Windows.Visibility.Hidden;
                    if (m_PWCtrl != null)
                    {
                        if (CloseControl())
                        {
                            hostWindowsForms.Child = null;
                        }
                        else
                        {
                            // The old window stays hosted and the current type is not changed, so
                            // a repeat request will try to close it again.
                            hostWindowsForms.Visibility = System.Windows.Visibility.Visible;
                            abort = true;
                            ret = false;
                        }
                    }
                    if (!abort)
                    {
                        // Recorded before the window is created, so a null control still blocks
                        // a repeat request with the same arguments.
                        m_CurUiType = uitype;
                        m_CurUiTypeInfo = uiinfo;

                        if (uitype == QuaneVelEnumUserinterfaceType.DefaultUserinterface)
                        {
                            State.SelectedFunction = null;
                            //dann anzeigen, dass es keine Edit Ui gibt
                            if (!m_HasEditUi)
                            {
                                lblNoDefaultUI.Visibility = System.Windows.Visibility.Visible;
                                StateMachine.MainUi.ShowStateList();
                                abort = true;
                            }
                            else
                            {
                                State.SetSelectedFunctionForDefaultFunction(Model.CommunicationProjectNode);
                            }
                        }
                        else
                        {
                            // For the default type with an edit UI, the label's visibility is left
                            // as it was.
                            lblNoDefaultUI.Visibility = System.Windows.Visibility.Collapsed;
                        }
                    }
                    if (!abort)
                    {
                        // If no window comes back, the host stays hidden and ret stays true,
                        // although the type is already recorded.
                        m_PWCtrl = clsQuaneVelHelpers.GetWindowControl(StateMachine.Addin, Model.CommunicationProjectNode, uitype, uiinfo, true);
                        if (m_PWCtrl != null)
                        {
                            // The hosted window is assumed to be a Windows Forms UserControl; any
                            // other type fails at Dock and the request is retried next time.
                            ctrl = m_PWCtrl as System.Windows.Forms.UserControl;
                            ctrl.Dock = DockStyle.Fill;
                            hostWindowsForms.Child = ctrl;
                            // Attached only after hosting, so a window that fails during setup
                            // never reports to the unload handler.
                            m_PWCtrl.UnloadEvent += new EventHandler<QuaneVelEventActionBaseArgs>(PWCtrl_UnloadEvent);
                            hostWindowsForms.Visibility = System.Windows.Visibility.Visible;
                        }
                    }
                }
                catch
                {
                    // Resetting the type makes the next call rebuild, whatever arguments it gets.
                    m_CurUiType = null;
                    ret = false;
                }
                StateMachine.MainUi.ControlInitializationActive = false;
            }

            return ret;
        }

    }
}
