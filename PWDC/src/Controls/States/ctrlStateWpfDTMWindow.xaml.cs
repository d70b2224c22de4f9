/*
 * Hosts a Windows Forms control, taken from the clsStateDTMWindow state, inside a WPF state view,
 * and acts as that control's owning window and descriptor. SetDataContext reads the control and
 * its source from the state and calls BeginInitialise with this object. It then docks the control
 * into hostWindowsForms and, for IQuaneVelControl1 controls, subscribes to their unload request
 * and begins showing them. Terminate detaches the control under m_LockObject, runs a close-UI
 * action through the model, and puts the control back if that action fails. The IQuaneVelWindow
 * Begin/End pairs complete through AsyncResultFactory without touching the view.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using PWBaseAddin.BaseClasses;
using PWBaseAddin.ActionClasses;
using System.Windows.Threading;
using PWUtil5;
using PWID;
using PWDC.Classes.Data;
using PWDC.Classes;
using PWDC.Classes.Actions;
using PWDC.Classes.States;
using PWDC.Interfaces;
using PWID.EventArgs;
using PWID.Interfaces;
using System.Windows.Forms.Integration;
using System.Windows.Forms;

namespace PWDC.Controls.States
{
  /// <summary>
  /// Interaction logic for ctrlStateWpfDTMWindow.xaml
  /// </summary>
  public partial class ctrlStateWpfDTMWindow : ctrlStateWpf, IQuaneVelWindow, IQuaneVelDescriptor
  {

    /// <summary>
    /// The hosted control. Terminate takes it and clears it under m_LockObject, so only one caller
    /// gets it for closing.
    /// </summary>
    private PWID.Interfaces.IQuaneVelControl m_PWCtrl;
    private Object m_LockObject = new Object();
    /// <summary>
    /// Descriptor of the object the control was opened for. It is passed to BeginInitialise and
    /// exposed through Source.
    /// </summary>
    private PWID.Interfaces.IQuaneVelDescriptor m_Source;


    /// <summary>
    /// Created once per instance and returned by Id, so the window keeps the same identity for its
    /// whole lifetime.
    /// </summary>
    private string m_ID = clsGuid.GetGuid(false);
    /// <summary>
    /// Set when the control itself asks to unload. Terminate then does not call
    /// StateMachine.RemoveState.
    /// </summary>
    private bool m_UserUnload;

    public ctrlStateWpfDTMWindow()
    {
      InitializeComponent();
    }

    #region ctrlState methods

    protected override void SetDataContext()
    {
      // The flag stays set while the control initialises. The empty catch below means an exception
      // in the try block still reaches the reset at the end.
      StateMachine.MainUi.ControlInitializationActive = true;

      try
      {
        // State is expected to be a clsStateDTMWindow; the control and source come from it.
        clsStateDTMWindow myState = State as clsStateDTMWindow;
        m_PWCtrl = myState.Ctrl;
        m_Source = myState.Source;

        if (m_PWCtrl != null)
        {
          var myControl = m_PWCtrl as System.Windows.Forms.UserControl;
          var myControl1 = m_PWCtrl as IQuaneVelControl1;
          // This window is passed as the owner, so the control later reaches the IQuaneVelWindow
          // members below.
          m_PWCtrl.BeginInitialise(this, m_Source, this.UiTyp, this.UiTypInfo, null, null);
          myControl.Dock = DockStyle.Fill;
          hostWindowsForms.Child = myControl;
          hostWindowsForms.Visibility = Visibility.Visible;
          // Only controls implementing IQuaneVelControl1 can request their own unload and get
          // BeginShow; plain controls are shown without it.
          if (myControl1 != null)
          {
            myControl1.RequestUnloadEvent += PWCtrl_RequestUnloadEvent;
            myControl1.BeginShow(null, null);
          }
        }
      }
      catch
      { }
      StateMachine.MainUi.ControlInitializationActive = false;
    }

    /// <summary>
    /// Raised by an IQuaneVelControl1 control asking to close. It records that the unload came from
    /// the control, then finishes this state with the control's event args.
    /// </summary>
    private void PWCtrl_RequestUnloadEvent(object sender, PWID.EventArgs.QuaneVelEventCancelBaseArgs e)
    {
      m_UserUnload = true;
      OnStateDone(e);
    }

    public override bool Terminate()
    {
      base.Terminate();

        
      #region clear

      bool myReturn = false;
      PWID.Interfaces.IQuaneVelControl myControl = null;
      // Takes the control and clears the field in one locked step. A second Terminate therefore
      // sees null and returns true instead of closing the same control twice.
      lock (m_LockObject)
      {
        myControl = m_PWCtrl;
        m_PWCtrl = null;
      }

      if (myControl != null)
      {
        var myControl1 = myControl as IQuaneVelControl1;
        List<clsBaseAction> myActionList = new List<clsBaseAction>();
        myActionList.Add(new clsActionCloseUI(StateMachine.Addin, myControl, false));
        if (myControl1 != null)
        {
          // Unsubscribed before the close action runs, so an unload request raised while closing
          // no longer reaches PWCtrl_RequestUnloadEvent.
          myControl1.RequestUnloadEvent -= PWCtrl_RequestUnloadEvent;
        }
        // Runs the close action under the localized UnloadWindow text. The bool result decides
        // whether the state is removed or the control is restored.
        myReturn = Model.StartAction(Addin.GetText(enumTextItem.UnloadWindow), myActionList);
        // The state is removed here only when termination did not start from the control's own
        // unload request.
        if (myReturn && (m_UserUnload == false))
        {
          StateMachine.RemoveState(State, true, false);
        }
        if (myReturn == false)
        {
          // On failure the control is put back, so a later Terminate can try again and the view
          // keeps it.
          lock (m_LockObject)
          {
            m_PWCtrl = myControl;
          }
        }
      }
      else
      {
        // Nothing is hosted, because it was never set or was already closed, so terminating counts
        // as success.
        myReturn = true;
      }
      #endregion

     return myReturn;
      
    }

    public override void ReactivateUI()
    {
    }
    #endregion

    #region IQuaneVelWindow
    /// <summary>
    /// The window always reports an empty caption.
    /// </summary>
    string IQuaneVelWindow.Caption
    {
      get { return ""; }
    }

    /// <summary>
    /// Worker for BeginSetCaption. The caption in the parameter is not read; the async result
    /// completes with true, or with the exception if one is caught, and any failure while
    /// completing is shown via PWDebug.
    /// </summary>
    void ActionSetCaption(object state)
    {
      try
      {
        bool myResult = false;

        ActionParameter myActionparameter = (ActionParameter)state;
        AsyncResult<bool> myAsyncResult = (AsyncResult<bool>)myActionparameter.AsyncResult;

        Exception myException = null;
        try
        {
          myResult = true;
        }
        catch (Exception myExc) { myException = myExc; }

        if (myException != null)
        {
          myAsyncResult.SetAsCompleted(myException, false);
        }
        else
        {
          myAsyncResult.SetAsCompleted(myResult, false);
        }
      }
      catch (Exception myExc)
      {
        PWDebug.ShowException(myExc);
      }
    }

    System.IAsyncResult IQuaneVelWindow.BeginSetCaption(string invokeid, string caption, System.AsyncCallback callback, object state)
    {
      // Packs the invoke id and caption with a bool AsyncResult and hands them to
      // AsyncResultFactory.StartAction, with ActionSetCaption as the worker. EndSetCaption reads
      // the bool back.
      return AsyncResultFactory.StartAction(new ActionParameterResult1<string>(new AsyncResult<bool>(callback, state), invokeid, caption), ActionSetCaption);
    }

    bool IQuaneVelWindow.EndSetCaption(System.IAsyncResult asyncResult)
    {
      return AsyncResultFactory.EndActionBool(asyncResult);
    }

    /// <summary>
    /// Worker for BeginProgress. It completes the async result with no value; the progress and
    /// state text are not used.
    /// </summary>
    void ActionProgress(object state)
    {
      try
      {
        ActionParameter myActionparameter = (ActionParameter)state;
        AsyncResultNoResult myAsyncResult = (AsyncResultNoResult)myActionparameter.AsyncResult;

        Exception myException = null;
        try
        {
        }
        catch (Exception myExc) { myException = myExc; }

        if (myException != null)
        {
          myAsyncResult.SetAsCompleted(myException, false);
        }
        else
        {
          myAsyncResult.SetAsCompleted(null, false);
        }
      }
      catch (Exception myExc)
      {
        PWDebug.ShowException(myExc);
      }
    }

    System.IAsyncResult IQuaneVelWindow.BeginProgress(float progress, string statetext, System.AsyncCallback callback, object state)
    {
      return AsyncResultFactory.StartAction(new ActionParameterResult2<float, string>(new AsyncResult<bool>(callback, state), "", progress, statetext), ActionProgress);
    }

    void IQuaneVelWindow.EndProgress(System.IAsyncResult asyncResult)
    {
      AsyncResultFactory.EndAction(asyncResult);
    }

    /// <summary>
    /// Worker for BeginShow. It completes with true; the control is already made visible by
    /// SetDataContext.
    /// </summary>
    void ActionShow(object state)
    {
      try
      {
        bool myResult = false;

        ActionParameter myActionparameter = (ActionParameter)state;
        AsyncResult<bool> myAsyncResult = (AsyncResult<bool>)myActionparameter.AsyncResult;

        Exception myException = null;
        try
        {
          myResult = true;
        }
        catch (Exception myExc) { myException = myExc; }

        if (myException != null)
        {
          myAsyncResult.SetAsCompleted(myException, false);
        }
        else
        {
          myAsyncResult.SetAsCompleted(myResult, false);
        }
      }
      catch (Exception myExc)
      {
        PWDebug.ShowException(myExc);
      }
    }

    System.IAsyncResult IQuaneVelWindow.BeginShow(string invokeid, System.AsyncCallback callback, object state)
    {
      return AsyncResultFactory.StartAction(new ActionParameter(new AsyncResult<bool>(callback, state), ""), ActionShow);
    }

    bool IQuaneVelWindow.EndShow(System.IAsyncResult asyncResult)
    {
      return AsyncResultFactory.EndActionBool(asyncResult);
    }

    /// <summary>
    /// The same descriptor that was handed to the control in BeginInitialise.
    /// </summary>
    public PWID.Interfaces.IQuaneVelDescriptor Source
    {
      get { return this.m_Source; }
    }

    /// <summary>
    /// Always Workspace for this window.
    /// </summary>
    PWID.Enumerations.QuaneVelEnumWindowTyp IQuaneVelWindow.WindowTyp
    {
      get { return PWID.Enumerations.QuaneVelEnumWindowTyp.Workspace; }
    }

    /// <summary>
    /// Passed to BeginInitialise in SetDataContext, together with the empty UiTypInfo. The control
    /// is therefore initialised as a MainWindow UI.
    /// </summary>
    public PWID.Enumerations.QuaneVelEnumUserinterfaceType UiTyp
    {
      get { return PWID.Enumerations.QuaneVelEnumUserinterfaceType.MainWindow; }
    }

    public string UiTypInfo
    {
      get { return ""; }
    }

    /// <summary>
    /// Worker for BeginUnload. It completes with true; closing the control is done in Terminate,
    /// not here.
    /// </summary>
    void ActionUnload(object state)
    {
      try
      {
        bool myResult = false;

        ActionParameter myActionparameter = (ActionParameter)state;
        AsyncResult<bool> myAsyncResult = (AsyncResult<bool>)myActionparameter.AsyncResult;

        Exception myException = null;
        try
        {
          myResult = true;
        }
        catch (Exception myExc) { myException = myExc; }

        if (myException != null)
        {
          myAsyncResult.SetAsCompleted(myException, false);
        }
        else
        {
          myAsyncResult.SetAsCompleted(myResult, false);
        }
      }
      catch (Exception myExc)
      {
        PWDebug.ShowException(myExc);
      }
    }

    System.IAsyncResult IQuaneVelWindow.BeginUnload(string invokeid, System.AsyncCallback callback, object state)
    {
      return AsyncResultFactory.StartAction(new ActionParameter(new AsyncResult<bool>(callback, state), ""), ActionUnload);
    }

    bool IQuaneVelWindow.EndUnload(System.IAsyncResult asyncResult)
    {
      return AsyncResultFactory.EndActionBool(asyncResult);
    }

    /// <summary>
    /// Handlers added to this and the following window events are discarded, so this window never
    /// calls any subscriber.
    /// </summary>
    event EventHandler<QuaneVelEventCancelBaseArgs> IQuaneVelWindow.UnloadValidEvent
    {
      add {}
      remove {}
    }

    event EventHandler<QuaneVelEventActionBaseArgs> IQuaneVelWindow.UnloadEvent
    {
      add {}
      remove {}
    }

    event EventHandler<QuaneVelEventBaseArgs> IQuaneVelWindow.LoadedEvent
    {
      add {}
      remove {}
    }

    event EventHandler<QuaneVelEventActionBaseArgs> IQuaneVelWindow.SetCaptionEvent
    {
      add {}
      remove {}
    }

    event EventHandler<QuaneVelEventActionBaseArgs> IQuaneVelWindow.ShowEvent
    {
      add {}
      remove {}
    }
    #endregion

    #region IQuaneVelDescriptor

    /// <summary>
    /// The GUID string created when the instance was constructed.
    /// </summary>
    public string Id
    {
      get { return m_ID; }
    }

    public string Version
    {
      get { return ""; }
    }

    /// <summary>
    /// Always reports the Control object type.
    /// </summary>
    public PWID.Enumerations.QuaneVelEnumObjectTyp ObjectTyp
    {
      get { return PWID.Enumerations.QuaneVelEnumObjectTyp.Control; }
    }
    #endregion

  }
}
