/*
 * Main WPF surface: a left column with the state and function lists, a splitter, and a host area
 * that shows one state control at a time. InitializeDC must run first, because it stores the state
 * machine, creates the view model that most public members use, and subscribes to state and
 * representation changes. State changes flow from the machine through StateMachine_StateChanged
 * into ShowStateUI or ShowNoStateUI, which swap the hosted control. A hosted control's StateDone
 * event hands its state back to the machine through SetNextState. The m_ChangeBlocked flag makes
 * state-change events be ignored while a swap is running.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Input.StylusPlugIns;
using System.Windows.Media;
using PWDC.Classes;
using PWDC.Classes.States;
using System.Windows.Forms;
using PWDC.Controls.States;
using PWDC.Classes.Functions;
using PWDC.Classes.ViewModel;
using System.Windows.Threading;
using PWDC.Interfaces;

namespace PWDC.Controls
{
    /// <summary>
    /// Interaktionslogik für ctrlMainUI.xaml
    /// </summary>
    public partial class ctrlMainUI : ctrlBaseWpf
    {
        #region members
        private clsMainUiViewModel m_ViewModel;
        private clsStateMachine m_StateMachine;

        /// <summary>
        /// True while ShowStateUI or ShowNoStateUI is swapping the hosted control.
        /// StateMachine_StateChanged does nothing while it is set, so a state change raised during
        /// the swap cannot start a nested swap.
        /// </summary>
        private bool m_ChangeBlocked;

        public event EventHandler CloseUI;
        public event EventHandler IconizeUI;

        /// <summary>
        /// Left column width as laid out in XAML, captured in the constructor. It is used to reopen
        /// the column after it was collapsed to zero.
        /// </summary>
        private GridLength m_DefColWidth;

        /// <summary>
        /// Touch-drag state for resizing the left column: whether a finger was down in the previous
        /// frame, and where it was.
        /// </summary>
        private bool m_FingerTouch = false;
        private double m_TouchX = 0;
        private double m_TouchY = 0;



        #endregion

        #region construction and initialization

        public ctrlMainUI()
        {
            this.InitializeComponent();
            m_DefColWidth = gridcolLeft.Width;

            AddTranslateControl(lblDevice);
            AddTranslateControl(lblFavorites);
            AddTranslateControl(lblSettings);
            AddTranslateControl(lblDeviceExchangeActive);
            AddTranslateControl(btCancelDeviceExchange);
            // Touch.FrameReported is application-wide rather than tied to this control, so every
            // touch frame arrives here; points are converted relative to gridModalDialogParent.
            System.Windows.Input.Touch.FrameReported += new TouchFrameEventHandler(Touch_FrameReported);
         

        }


        /// <summary>
        /// Lets a finger drag resize the left column, using only the first touch point. A drag
        /// starts when a finger is down left of the splitter's right edge. Each later frame whose
        /// move is mostly horizontal adds the X delta to the column width, clamped at zero.
        /// Example: with column 200 and finger moving from X 100 to X 130 while Y changes by 10,
        /// the width becomes 230.
        /// </summary>
        void Touch_FrameReported(object sender, TouchFrameEventArgs e)
        {
            TouchPointCollection sp = e.GetTouchPoints(gridModalDialogParent);
            if (sp.Count >= 1)
            {
                // A lifting point ends the drag.
                bool ftouch = (sp[0].Action != TouchAction.Up);
                if (ftouch)
                {
                    double splitwidth = gridcolLeft.Width.Value + gridcolSplitter.Width.Value;
                    // Touches right of the column plus splitter belong to the state area and do
                    // not resize.
                    if (sp[0].Position.X > splitwidth)
                        ftouch = false;
                }

                if (ftouch)
                {
                   // The first frame of a drag only records the starting point.
                   if (!m_FingerTouch)
                    {
                        m_TouchX = sp[0].Position.X;
                        m_TouchY = sp[0].Position.Y;
                    }
                    else
                    {
                        // Only moves whose horizontal part is larger resize, so mostly vertical
                        // swipes leave the width unchanged. The stored position is updated either
                        // way.
                        if (Math.Abs(m_TouchX - sp[0].Position.X) > Math.Abs(m_TouchY - sp[0].Position.Y))
                        {
                            double splitwidth = gridcolLeft.Width.Value + sp[0].Position.X - m_TouchX;
                            if (splitwidth < 0)
                                splitwidth = 0.0;
                            gridcolLeft.Width = new GridLength(splitwidth);
                        }
                        m_TouchX = sp[0].Position.X;
                        m_TouchY = sp[0].Position.Y;
                    }
                }
                // Kept for the next frame. False means the next qualifying touch starts a new drag
                // from its own position.
                m_FingerTouch = ftouch;
            }
        }

            

        #endregion

        #region properties

        public clsMainUiViewModel ViewModel
        {
            get { return m_ViewModel; }
        }



        #endregion

        #region public

        /// <summary>
        /// Shows a WinForms common dialog while the view model's ModalActionActive is set, and
        /// clears the flag in finally. Exceptions are swallowed, in which case the result stays
        /// Cancel.
        /// </summary>
        public DialogResult ShowDialog(IWin32Window parent, CommonDialog dlg)
        {
            DialogResult result = System.Windows.Forms.DialogResult.Cancel;

            m_ViewModel.ModalActionActive = true;

            try
            {
                
                result = dlg.ShowDialog(parent);
            }
            catch
            { 
            }
            finally
            {
                m_ViewModel.ModalActionActive = false;
            }
            return result;
        }

        /// <summary>
        /// Same pattern for a WinForms form: the flag is cleared in finally, exceptions are
        /// swallowed and no result is returned.
        /// </summary>
        public void ShowDialog(IWin32Window parent, System.Windows.Forms.Form frm)
        {
            m_ViewModel.ModalActionActive = true;

            try
            {

                frm.ShowDialog(parent);
            }
            catch
            {
            }
            finally
            {
                m_ViewModel.ModalActionActive = false;
            }

        }

                

        /// <summary>
        /// Reopens the state list at its default width only if it was collapsed to zero or less; a
        /// positive width is kept.
        /// </summary>
        public void ShowStateList()
        {
            if (gridcolLeft.Width.Value <= 0)
            {
                gridcolLeft.Width = m_DefColWidth;
            }
        }

        /// <summary>
        /// Detaches and terminates the current state control, ignoring its Terminate result, unlike
        /// ShowStateUI. It then hosts a fresh ctrlWpfNoState in the addin's main language. The host
        /// stays collapsed during the swap, and the state list is reopened afterwards.
        /// </summary>
        public void ShowNoStateUI()
        {          
            ctrlStateWpf currentw = null;           
           
            m_ChangeBlocked = true;

            if (hostWpf.Child != null)
            {
                currentw = hostWpf.Child as ctrlStateWpf;
                hostWpf.Child = null;

                hostWpf.Visibility = System.Windows.Visibility.Collapsed;
                if (currentw != null)
                {
                    currentw.Terminate();
                }
            }

            ctrlWpfNoState newui = new ctrlWpfNoState();

            newui.SetLanguage(m_StateMachine.Addin.MainLanguage);
            hostWpf.Child = newui;

            hostWpf.Visibility = System.Windows.Visibility.Visible;
            ShowStateList();

            m_ChangeBlocked = false;

        }

        /// <summary>
        /// Replaces the hosted control with a new instance of state.UIType, initialized for this
        /// state. If the same state is already shown and force is false, or if the current
        /// control's Terminate returns false, nothing is replaced and the current control only gets
        /// ReactivateUI. The veto case returns false; the already-shown case returns true.
        /// </summary>
        public bool ShowStateUI(clsState state, bool force = false)
        {
            bool success = false;
         

            bool handled = false;
            ctrlStateWpf currentw = hostWpf.Child as ctrlStateWpf;
                 
            if (currentw != null && currentw.State == state && !force)
            {
                success = true;
                handled = true;
                
            }

            if (!handled && currentw != null)
            {
               success = currentw.Terminate();
               if (!success)
               {
                   handled = true;
               }                      
            }
            

            if (!handled)
            {
                m_ChangeBlocked = true;
                hostWpf.Visibility = System.Windows.Visibility.Collapsed;


                // UIType needs a public parameterless constructor for Activator.CreateInstance.
                // The object is hosted only if it derives from ctrlStateWpf.
                object newobj = Activator.CreateInstance(state.UIType);
                if (newobj is ctrlStateWpf)
                {
                    ctrlStateWpf newui = (ctrlStateWpf)newobj;
                    newui.Initialize(m_StateMachine, state);
                    // The new control's StateDone leads to BaseControl_StateDone, which moves the
                    // state machine to its next state.
                    newui.StateDone += new EventHandler(BaseControl_StateDone);
                    newui.FontFamily = FontFamily;
                    newui.FontSize = FontSize;


                    hostWpf.Child = newui;

                    newui.Focus();

                    success = true;
                }

                m_ChangeBlocked = false;
                m_ViewModel.SelectedState = state;

                hostWpf.Visibility = System.Windows.Visibility.Visible;

                
            }
            else
            {
                 currentw.ReactivateUI();
            }
            return success;
        }

        /// <summary>
        /// Applies the addin's main language to a hosted ctrlStateWpf, the view model and this
        /// control's own translated elements. A hosted ctrlWpfNoState is not updated here.
        /// </summary>
        public void SetLanguage()
        {
            ctrlStateWpf currentw = hostWpf.Child as ctrlStateWpf;

            if (currentw != null)
            {
                currentw.SetLanguage(m_StateMachine.Addin.MainLanguage);
            }
            
            m_ViewModel.SetLanguage();
            base.SetLanguage(m_StateMachine.Addin.MainLanguage);
        }

        /// <summary>
        /// Stores the left column width, truncated to int, in the configuration. InitializeDC
        /// applies it again when it is not negative.
        /// </summary>
        public void PrepareClose()
        {
            m_StateMachine.Configuration.TreeWidth = (int)gridcolLeft.Width.Value;
            
        }

        public void SetProgress(float progress)
        {
            m_ViewModel.Progress = progress;
        }

        public void ShowMessage(string text, enumMsgBoxButtons buttons, params Action[] actionlist)
        {
            m_ViewModel.ShowMessage(text, buttons, actionlist);
        }

        /// <summary>
        /// Must be called before the other public members, which use the state machine or the view
        /// model. It sets the colour resources, builds the view model as data context, hooks the
        /// row renumbering, applies the stored column width, shows the current state if there is
        /// one, and applies the language last.
        /// </summary>
        public void InitializeDC(clsStateMachine statemachine)
        {
            m_StateMachine = statemachine;

            m_StateMachine.StateChanged += new EventHandler(StateMachine_StateChanged);           
            
            m_StateMachine.Configuration.RepresentationChanged += new EventHandler(Configuration_RepresentationChanged);
            // Invoked directly so the colour resources match the current representation before any
            // change event arrives.
            Configuration_RepresentationChanged(m_StateMachine.Configuration, new EventArgs());


            m_ViewModel = new clsMainUiViewModel(statemachine);
            DataContext = m_ViewModel;

            

            gridState.ItemContainerGenerator.ItemsChanged += new System.Windows.Controls.Primitives.ItemsChangedEventHandler(gridState_ItemContainerGenerator_ItemsChanged);



            // A negative stored width keeps the XAML default.
            if (m_StateMachine.Configuration.TreeWidth >= 0)
            {
                gridcolLeft.Width = new GridLength((double)m_StateMachine.Configuration.TreeWidth);
            }

            if (m_StateMachine.CurrentState != null)
            {
                ShowStateUI(m_StateMachine.CurrentState);
            }

            SetLanguage();

            
        }

        #endregion

        #region public internal

        /// <summary>
        /// Forwards the request to the hosted control if it implements IDtmUI. It returns false
        /// when nothing is hosted or the child does not implement that interface.
        /// </summary>
        public bool ShowDeviceDtmUi(PWID.Enumerations.QuaneVelEnumUserinterfaceType uitype, string uiinfo)
        {
            bool success = false;

            IDtmUI currentw = null;
            if (hostWpf.Child != null)
            {
                currentw = hostWpf.Child as  IDtmUI;

                

            }

            if (currentw != null)
            {
                success = currentw.ShowUi(uitype, uiinfo);
            }

            return success;
        }



        /// <summary>
        /// Decides whether the hosted control may be closed. If a state is given and the hosted
        /// state control shows a different state, the result is true without asking the control.
        /// Otherwise an IDtmUI child decides through its own CloseControl, and any other child, or
        /// no child, gives true.
        /// </summary>
        public bool CloseControl(enumState? state = null)
        {
            bool success = false;

            if (state.HasValue && hostWpf.Child != null)
            {
                ctrlStateWpf currentw = hostWpf.Child  as ctrlStateWpf;
                if (currentw != null)
                {
                    if (currentw.State.State != state)
                        success = true;
                }
            }


            if (!success)
            {
                IDtmUI currentw = null;
                if (hostWpf.Child != null)
                {
                    currentw = hostWpf.Child as  IDtmUI; 
                }

                if (currentw != null)
                {
                    success = currentw.CloseControl();

                }
                else
                {
                    success = true;
                }
            }

            return success;
        }

        public void ShowWaitWindow(string title)
        {
            m_ViewModel.ShowWaiting(title);
        }

        /// <summary>
        /// Does nothing if the view model has no waiting box.
        /// </summary>
        public void HideWaitWindow()
        {
            if (m_ViewModel.WaitingBox != null)
                m_ViewModel.WaitingBox.Hide();
        }

        #endregion

        #region events

        private void btClose_Click(object sender, RoutedEventArgs e)
        {
            if (CloseUI != null)
                CloseUI(this, e);
        }

        private void btIconize_Click(object sender, RoutedEventArgs e)
        {
            if (IconizeUI != null)
                IconizeUI(this, e);
        }

        /// <summary>
        /// Toggles the left column between collapsed and the XAML default width. A width set by
        /// touch dragging is not restored.
        /// </summary>
        private void btSplitHide_Click(object sender, MouseButtonEventArgs e)
        {
            if (gridcolLeft.Width.Value > 0)
            {
                gridcolLeft.Width = new GridLength(0);
            }
            else
            {
                gridcolLeft.Width = m_DefColWidth;
            }
        }


        #endregion

        #region event handler

        /// <summary>
        /// Marks every key as handled, so the state grid never processes keyboard input itself.
        /// </summary>
        private void gridState_PreviewKeyDown(object sender, System.Windows.Input.KeyEventArgs e)
        {
            e.Handled = true;
        }

        /// <summary>
        /// Attached to state rows. It walks up from the clicked element to the nearest cell or
        /// column header. When a cell was hit, the click is dropped unless its row carries a
        /// clsState. States with RestartOnSelect go back through the state machine with SetState;
        /// any other state just has its control shown.
        /// </summary>
        private void gridState_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            DataGridRow row = sender as DataGridRow;
            
            DependencyObject dep = (DependencyObject)e.OriginalSource; 

            while ((dep != null) && !(dep is System.Windows.Controls.DataGridCell) && !(dep is System.Windows.Controls.Primitives.DataGridColumnHeader)) 
            { 
                dep = VisualTreeHelper.GetParent(dep); 
            } 



            if (dep is System.Windows.Controls.DataGridCell)
            {                
               while ((dep != null) && !(dep is DataGridRow))
               {
                   dep = VisualTreeHelper.GetParent(dep);
               }
               if (dep != null)
               {
                   if (!(((DataGridRow)dep).Item is clsState))
                       row = null;
               }
               else
               {
                   row = null;
               }         
            }

            if (row != null)
            {
                clsState state = row.Item as clsState;    
                if (state != null)
                {

                    if (state.RestartOnSelect)
                    {
                        m_StateMachine.SetState(state, false);
                    }
                    else
                    {                        
                        ShowStateUI(state);
                    }
                }
            }

        }

        /// <summary>
        /// Headers are 1-based; for example, row index 0 shows "1".
        /// </summary>
        private void gridState_LoadingRow(object sender, DataGridRowEventArgs e)
        {
            e.Row.Header = (e.Row.GetIndex() + 1).ToString();
        }



        /// <summary>
        /// Renumbers headers by counting only visible rows, so collapsed rows leave no gap:
        /// visible, collapsed, visible gives 1 and 2.
        /// </summary>
        private void gridState_ItemContainerGenerator_ItemsChanged(object sender, System.Windows.Controls.Primitives.ItemsChangedEventArgs e)
        {
            int number = 0;
            var rows = FindVisualChildren<DataGridRow>(gridState);

            foreach (DataGridRow row in rows)
            {
                if (row.Visibility == Visibility.Visible)
                {
                    number++;
                    row.Header = number.ToString();
                }
            }
        }

        /// <summary>
        /// Returns the direct visual children of the element that are of type T, in child order. It
        /// does not descend further, and a null element yields an empty list.
        /// </summary>
        private static List<T> FindVisualChildren<T> (DependencyObject dependencyObject) where T:DependencyObject
        {
           List<T> retval = new List<T>();

           if (dependencyObject != null)
           {
                for (int i = 0; i < VisualTreeHelper.GetChildrenCount(dependencyObject); i++)
                {
                    DependencyObject child = VisualTreeHelper.GetChild(dependencyObject, i);
                    if (child != null && child is T)
                        retval.Add((T)child);
                }
            }
            return retval;
        }

        /// <summary>
        /// Runs the clicked function's command only while a state is selected and the function is
        /// not already that state's selected function. Clicking the current function again
        /// therefore does nothing.
        /// </summary>
        private void gridFunction_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            DataGridRow row = sender as DataGridRow;
            if (row != null)
            {
                clsFunction function = row.Item as clsFunction;
                if (function != null && m_ViewModel.SelectedState != null && m_ViewModel.SelectedState.SelectedFunction != function)
                {
                    function.Command.Execute(null);

                }
            }
        }

        /// <summary>
        /// Same key swallowing as the state grid, for the function grid.
        /// </summary>
        private void gridFunction_PreviewKeyDown(object sender, System.Windows.Input.KeyEventArgs e)
        {
            e.Handled = true;
        }




        /// <summary>
        /// Resets progress and then either shows the new state or, with no current state, the
        /// placeholder. The list selection follows the current state only if it is a StackState;
        /// otherwise the selection is cleared.
        /// </summary>
        private void StateMachine_StateChanged(object sender, EventArgs e)
        {
            if (!m_ChangeBlocked)
            {
                SetProgress(0);

                if (m_StateMachine.CurrentState != null)
                {
                    if (!m_StateMachine.CurrentState.StackState)
                        gridState.SelectedItem = null;
                    else
                    {
                        gridState.SelectedItem = m_StateMachine.CurrentState;
                    }

                    ShowStateUI(m_StateMachine.CurrentState);
                }
                else
                {
                    
                    ShowNoStateUI();
                    
                }
            }
        }

        /// <summary>
        /// Moves the state machine on from the state of the control that finished. Senders that are
        /// not ctrlStateWpf are ignored.
        /// </summary>
        void BaseControl_StateDone(object sender, EventArgs e)
        {
            if (m_StateMachine != null)
            {
                clsState state = null;
                if (sender is ctrlStateWpf)
                {
                    state = ((ctrlStateWpf)sender).State;
                }
                if (state != null)
                    m_StateMachine.SetNextState(state);
            }
        }

        /// <summary>
        /// Points a generic key at its representation-specific value. For a representation R,
        /// Resources["DCHighlightTextColor"] takes the value stored under "R_DCHighlightTextColor".
        /// </summary>
        private void SetResource(string representation, string name)
        {
            Resources[name] = Resources[representation + "_" + name];
        }


        /// <summary>
        /// Switches all six colour keys to the set for the configuration's current representation.
        /// Senders that are not clsConfiguration are ignored.
        /// </summary>
        void Configuration_RepresentationChanged(object sender, EventArgs e)
        {
            clsConfiguration configuration = sender as clsConfiguration;
            if (configuration != null)
            {
                string representation = configuration.Representation.ToString();
                SetResource(representation, "DCMainMenuBackgroundColor");
                SetResource(representation, "DCMainMenuTextColor");
                SetResource(representation, "DCMainMenuBorderColor");
                SetResource(representation, "DCHighlightTextColor");
                SetResource(representation, "DCStateListBorderColor");
                SetResource(representation, "DCQuaneVelLogoTextColor");
            }
        }

        #endregion

       

       

        
    }
}
