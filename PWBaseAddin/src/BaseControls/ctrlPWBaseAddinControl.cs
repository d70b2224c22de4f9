/*
 * Base user control that a host drives through explicitly implemented interfaces to initialise,
 * show, set the language and unload. Each Begin call packs its arguments and a new async result
 * into a parameter object and passes it to clsAsyncResultFactory.StartAction. StartAction queues
 * the matching Action method on the thread pool, or sends it through the GUI thread invoker once
 * BeginInitialise has taken one from the source add-in. The Action method runs a virtual hook that
 * subclasses override, then completes the async result with the hook's value or the exception it
 * caught, which the End call collects. Initialise stores the parent window, the source add-in and
 * the UI type, and subclasses read them through the protected properties.
 */
using System;
using System.Threading;
using System.Drawing;
using System.Resources;
using System.Windows.Forms;
using System.Reflection;
using PWID.Enumerations;
using PWID.Interfaces;
using PWID.EventArgs;
using PWBaseAddin.BaseClasses;
using PWBaseAddin.HelperClasses;

namespace PWBaseAddin.BaseControls
{
  public class ctrlPWBaseAddinControl : UserControl, IQuaneVelInfomation, IQuaneVelControl1, IQuaneVelControl, IQuaneVelDescriptor
  {
    private Icon m_CompanyIcon;
    private Icon m_Icon;
    private IQuaneVelWindow m_ControlParent;
    private clsPWBaseAddin m_SourceObject;
    /// <summary>
    /// Stays null until BeginInitialise receives a clsPWBaseAddin, so any action started before
    /// that runs on a thread-pool thread.
    /// </summary>
    private IQuaneVelGUIThreadInvoker m_GUIThreadInvoker;
    private QuaneVelEnumUserinterfaceType m_Typ;
    private int m_Language;
    private string m_TypInfo = "";
    private string m_Caption;
    private System.ComponentModel.IContainer components;
    private string m_Id = "";
    private string m_Version ="";
    private string m_Company = "";
    private string m_Description = "";
    private string m_Name = "";
    /// <summary>
    /// Size.Empty means no standard size is set, and StandardSize then reports the control's
    /// current Size.
    /// </summary>
    private Size m_StandardSize = Size.Empty;

    //---------------------------------------------------------------------------------------
    // construction / destruction
    //---------------------------------------------------------------------------------------
    public ctrlPWBaseAddinControl()
    {
      InitializeComponent();
    }

    /// <summary>
    /// After the components are disposed, the references to the source add-in, the parent window
    /// and the invoker are cleared so this control no longer holds them.
    /// </summary>
    protected override void Dispose(bool disposing)
    {
      if (disposing && (components != null))
      {
        components.Dispose();
      }
      //
      m_SourceObject = null;
      m_ControlParent = null;
      m_GUIThreadInvoker = null;
      //
      base.Dispose(disposing);
    }

    #region IQuaneVelDescriptor
    /// <summary>
    /// An empty string means no id is set yet. The first read creates and keeps an upper-case GUID
    /// in braces. Setting the id back to "" through SetQuaneVelDescriptor makes the next read
    /// create a new one.
    /// </summary>
    string IQuaneVelDescriptor.Id => ( (m_Id=="") ? m_Id = "{" + Guid.NewGuid().ToString().ToUpper() + "}" : m_Id);
    QuaneVelEnumObjectTyp IQuaneVelDescriptor.ObjectTyp => QuaneVelEnumObjectTyp.UI;
    /// <summary>
    /// Filled on first read from the version of the assembly that calls this getter, unless
    /// initialise or SetQuaneVelDescriptor set it first. A null passed to SetQuaneVelDescriptor is
    /// not "", so this getter returns null.
    /// </summary>
    string IQuaneVelDescriptor.Version => ((m_Version == "") ? m_Version = Assembly.GetCallingAssembly().GetName().Version.ToString() : m_Version);
    #endregion

    #region IQuaneVelInfomation
    string IQuaneVelInfomation.Company => m_Company;
    Icon IQuaneVelInfomation.CompanyIcon => m_CompanyIcon;
    string IQuaneVelInfomation.Description => m_Description;
    Icon IQuaneVelInfomation.Icon => m_Icon;
    string IQuaneVelInfomation.Name => m_Name;
    #endregion

    #region Event
    public event EventHandler<QuaneVelEventCancelBaseArgs> RequestUnloadEvent;
    #endregion

    #region IQuaneVelControl implementation
    /// <summary>
    /// Runs on the thread that StartAction chose. The cast must match the parameter object built in
    /// BeginInitialise. Any exception, including one thrown by the hook, goes to the async result
    /// instead of being thrown here.
    /// </summary>
    private void ActionInitialize(object state)
    {
      bool bok = false;
      clsActionParameterResult4<IQuaneVelWindow, IQuaneVelDescriptor, QuaneVelEnumUserinterfaceType, string> actionpar = (clsActionParameterResult4<IQuaneVelWindow, IQuaneVelDescriptor, QuaneVelEnumUserinterfaceType, string>)state;
      clsAsyncResult<Boolean> asyncresult = (clsAsyncResult<Boolean>)actionpar.AsyncResult;
      Exception exc = null;
      //
      try
      {
        m_ControlParent = actionpar.Result1;
        m_SourceObject = actionpar.Result2 as clsPWBaseAddin;
        m_Typ = actionpar.Result3;
        m_TypInfo = actionpar.Result4;
        //
        if ((m_ControlParent != null) & (m_Caption != null))
        {
          m_ControlParent.BeginSetCaption(Guid.NewGuid().ToString(), m_Caption, null, null);
        }

        if (m_SourceObject != null)
        {
          IQuaneVelInfomation sourceinf = m_SourceObject;
          IQuaneVelDescriptor sourcedescr = m_SourceObject;
          //
          if (m_Icon == null) m_Icon = sourceinf.Icon;
          m_CompanyIcon = sourceinf.CompanyIcon;
          m_Company = sourceinf.Company;
          m_Description = sourceinf.Description;
          m_Name = sourceinf.Name;
          m_Version = sourcedescr.Version;
        }

        // Called after the fields are filled, so the hook can use SourceObject, ControlParent and
        // the info values. Its return value becomes the result of EndInitialise.
        bok = OnControlInitialise();
      }
      catch (Exception e)
      {
        exc = e;
      }
      //
      if (exc != null)
      {
        asyncresult.SetAsCompleted(exc, false);
        return;
      }
      asyncresult.SetAsCompleted(bok, false);
    }

    IAsyncResult IQuaneVelControl.BeginInitialise(IQuaneVelWindow wnd, IQuaneVelDescriptor srcobj, QuaneVelEnumUserinterfaceType typ, string typinfo, AsyncCallback callback, Object state)
    {
      clsPWBaseAddin sourceobj = srcobj as clsPWBaseAddin;
      if (sourceobj != null)
      {
        // Taken before StartAction, so this call and the later ones go through the source's GUI
        // invoker. With any other source type the field keeps its previous value.
        m_GUIThreadInvoker = sourceobj.UIKernel.GUIThreadInvoker;
      }
      return clsAsyncResultFactory.StartAction(new clsActionParameterResult4<IQuaneVelWindow, IQuaneVelDescriptor, QuaneVelEnumUserinterfaceType, string>(new clsAsyncResult<Boolean>(callback, state), "", wnd, srcobj, typ, typinfo), new WaitCallback(this.ActionInitialize), m_GUIThreadInvoker);
    }

    bool IQuaneVelControl.EndInitialise(IAsyncResult asyncResult)
    {
      return clsAsyncResultFactory.EndActionBool(asyncResult);
    }

    private void ActionShow(object state)
    {
      clsActionParameter actionpar = (clsActionParameter)state;
      clsAsyncResultNoResult resultasync = (clsAsyncResultNoResult)actionpar.AsyncResult;
      Exception exc = null;
      //
      try
      {
        OnShow();
      }
      catch (Exception e)
      {
        exc = e;
      }
      if (exc != null)
      {
        resultasync.SetAsCompleted(exc, false);
        return;
      }
      //
      resultasync.SetAsCompleted(null, false);
    }

    IAsyncResult IQuaneVelControl1.BeginShow(AsyncCallback callback, Object state)
    {
      return clsAsyncResultFactory.StartAction(new clsActionParameter(new clsAsyncResultNoResult(callback, state), ""), new WaitCallback(this.ActionShow), m_GUIThreadInvoker);
    }

    void IQuaneVelControl1.EndShow(IAsyncResult asyncResult)
    {
      clsAsyncResultFactory.EndAction(asyncResult);
    }

    private void ActionSetLanguage(object state)
    {
      bool bok = false;
      clsActionParameterResult1<int> actionpar = (clsActionParameterResult1<int>)state;
      clsAsyncResult<Boolean> asyncresult = (clsAsyncResult<Boolean>)actionpar.AsyncResult;
      Exception exc = null;
      //
      try
      {
        // Stored before the hook, so an override of OnLanguage can read it through Language. The
        // result is true whenever the hook does not throw.
        m_Language = actionpar.Result1;
        OnLanguage();
        bok = true;
      }
      catch (Exception e)
      {
        exc = e;
      }
      if (exc != null)
      {
        asyncresult.SetAsCompleted(exc, false);
        return;
      }
      asyncresult.SetAsCompleted(bok, false);
    }

    IAsyncResult IQuaneVelControl.BeginSetLanguage(int languageid, AsyncCallback callback, Object state)
    {
      return clsAsyncResultFactory.StartAction(new clsActionParameterResult1<int>(new clsAsyncResult<Boolean>(callback, state), "", languageid), new WaitCallback(this.ActionSetLanguage), m_GUIThreadInvoker);
    }

    bool IQuaneVelControl.EndSetLanguage(IAsyncResult asyncResult)
    {
      return clsAsyncResultFactory.EndActionBool(asyncResult);
    }

    private void ActionUnload(object state)
    {
      bool bok = false;
      clsActionParameter actionpar = (clsActionParameter)state;
      clsAsyncResult<Boolean> asyncresult = (clsAsyncResult<Boolean>)actionpar.AsyncResult;
      Exception exc = null;
      //
      try
      {
        // EndUnload returns the hook's answer, and the base hook returns true.
        bok = OnControlUnload();
      }
      catch (Exception e)
      {
        exc = e;
      }
      if (exc != null)
      {
        asyncresult.SetAsCompleted(exc, false);
        return;
      }
      asyncresult.SetAsCompleted(bok, false);
    }

    IAsyncResult IQuaneVelControl.BeginUnload(AsyncCallback callback, Object state)
    {
      return clsAsyncResultFactory.StartAction(new clsActionParameter(new clsAsyncResult<Boolean>(callback, state), ""), new WaitCallback(this.ActionUnload), m_GUIThreadInvoker);
    }

    bool IQuaneVelControl.EndUnload(IAsyncResult asyncResult)
    {
      return clsAsyncResultFactory.EndActionBool(asyncResult);
    }

    public int Language => m_Language;

    /// <summary>
    /// Example: with no standard size set, a control sized 300x200 reports 300x200. After
    /// SetStandardSize(new Size(400, 150)) it reports 400x150 whatever its Size is.
    /// </summary>
    Size IQuaneVelControl.StandardSize => (m_StandardSize.IsEmpty ? this.Size : m_StandardSize);

    public event EventHandler<QuaneVelEventBaseArgs> StandardSizeChanged;
    #endregion

    /// <summary>
    /// Raises StandardSizeChanged on every call, even when the size is unchanged. Passing
    /// Size.Empty makes StandardSize report Size again.
    /// </summary>
    protected void SetStandardSize(Size size)
    {
      m_StandardSize = size;
      //
      if (StandardSizeChanged != null)
      {
        StandardSizeChanged(this, new QuaneVelEventBaseArgs());
      }
    }

    /// <summary>
    /// Passing "" as the id makes the next Id read create a new GUID. Passing "" as the version
    /// makes the next Version read take the calling assembly's version.
    /// </summary>
    protected void SetQuaneVelDescriptor(string id, string version)
    {
      m_Id = id;
      m_Version = version;
    }

    /// <summary>
    /// Called on the action's thread during initialise. Returning false makes EndInitialise return
    /// false.
    /// </summary>
    protected virtual bool OnControlInitialise()
    {
      return true;
    }

    protected virtual bool OnControlUnload()
    {
      return true;
    }

    protected virtual void OnLanguage()
    {

    }

    protected virtual void OnShow()
    {
    }

    protected clsPWBaseAddin SourceObject => m_SourceObject;

    protected QuaneVelEnumUserinterfaceType UiTyp => m_Typ;
    protected string UiTypInfo => m_TypInfo;

    protected IQuaneVelWindow ControlParent => m_ControlParent;

    protected string Caption
    {
      get => m_Caption;
      set
      {
        m_Caption = value;
        // The caption is only stored while no parent is known, and ActionInitialize sends it
        // later. Setting null stores null and sends nothing.
        if ((m_Caption != null) & (m_ControlParent != null))
        {
          m_ControlParent.BeginSetCaption(Guid.NewGuid().ToString(), m_Caption, null, null);
        }
      }
    }
    protected Icon Icon
    {
      get => m_Icon;
      set => m_Icon = value;
    }

    private void InitializeComponent()
    {
      this.SuspendLayout();
      // 
      // ctrlPWBaseAddinControl
      // 
      this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.None;
      this.Name = "ctrlPWBaseAddinControl";
      this.ResumeLayout(false);
    }
  }
}
