using System;
using System.Collections.Generic;
using PWID.Interfaces;
using PWID.Enumerations;
using System.Windows.Forms;
using System.Collections.ObjectModel;
using System.Reflection;
using PWBaseAddin.HelperClasses;
using System.Threading;
using PWID.Interfaces.BaseInterfaces;
using PWID.Classes;
using PWBaseAddin.Controls;
using PWID.EventArgs;

namespace PWBaseAddin.BaseClasses
{
  /// <summary>
  /// Stellt die Basisklasse für ein nicht visuelles QuaneVel AddIn dar.
  /// </summary>
  public abstract class clsPWBaseAddin : PWBaseAddin.BaseClasses.clsPWBaseClass, IQuaneVelAddinKernel, IQuaneVelDescriptor, IQuaneVelControlInformation
  {
    /// <summary>
    /// Hält den AddIn-Typ.
    /// </summary>
    private PWID.Enumerations.QuaneVelEnumAddinTyp m_AddinTyp;
    /// <summary>
    /// Hält eine Instanz vom UI-Kernel.
    /// </summary>
    private PWID.Interfaces.IQuaneVelUIKernel m_UIKernel;
    /// <summary>
    /// Hält die aktuelle Sprach-ID.
    /// </summary>
    private int m_Language;

    /// <summary>
    /// Instanziiert.
    /// </summary>
    /// <param name="id">GUID für die Eindeutigkeit des AddIns.</param>
    public clsPWBaseAddin(string id)
      : base(id)
    {
      // The version in the descriptor is that of the assembly declaring the concrete add-in type,
      // read once at construction.
      this.SetQuaneVelDescriptor(PWID.Enumerations.QuaneVelEnumObjectTyp.AddinKernel, this.GetType().Assembly.GetName().Version.ToString());
      // GUIThread is shared by all add-ins. The thread that constructs the first add-in becomes
      // the GUI thread, and later instances never replace it.
      if (clsAsyncResultNoResult.GUIThread == null)
      {
        clsAsyncResultNoResult.GUIThread = System.Threading.Thread.CurrentThread;
      }
    }
    /// <summary>
    /// Instanziiert.
    /// </summary>
    /// <param name="id">GUID für die Eindeutigkeit des AddIns.</param>
    /// <param name="typ">Der AddIn-Typ.</param>
    public clsPWBaseAddin(string id, PWID.Enumerations.QuaneVelEnumAddinTyp typ)
      : this(id)
    {
      this.m_AddinTyp = typ;
    }

    /// <summary>
    /// Gibt die Ressourcen frei.
    /// </summary>
    /// <param name="disposing">Wenn <c>true</c>, then managed Ressourcen als auch unmanaged Ressourcen freigeben. Wenn <c>false</c>, dann nur unmanged.</param>
    /// <returns>true, wenn Wert geändert wurde, false wenn nicht</returns>
    protected override bool Dispose(bool disposing)
    {
      bool changed = false;
      // The base class is disposed first, the UI kernel reference is dropped afterwards, and the
      // base result is returned unchanged.
      changed = base.Dispose(disposing);
      this.m_UIKernel = null;
      return changed;
    }

    #region IQuaneVelControlInformation Members

    /// <summary>
    /// Action für Interface-Methode IQuaneVelControlInformation.BeginGetUserInterfaceInfo.
    /// </summary>
    /// <param name="state">Von BeginGetUserInterfaceInfo an den Konstruktor GetUserInterfaceControlName übergebene Info.</param>
    private void Action_GetUserInterfaceInfo(object state)
    {
      try
      {
        // Every Action_ method follows the same pattern: unpack the parameter object built by its
        // Begin method, call the virtual hook, then complete the async result with the hook's
        // value or its exception. The outer catch discards anything thrown while unpacking or
        // completing, so no exception ever leaves an action.
        clsActionParameterResult2<PWID.Enumerations.QuaneVelEnumUserinterfaceType, string> v_state =
          state as clsActionParameterResult2<PWID.Enumerations.QuaneVelEnumUserinterfaceType, string>;

        clsAsyncResult<QuaneVelUserInterfaceInformation> result =
          v_state.AsyncResult as clsAsyncResult<QuaneVelUserInterfaceInformation>;

        //ohne Result als Fehler von Derived
        Exception ex = null;
        QuaneVelUserInterfaceInformation retval = null;
        try
        {
          // Overrides may return null, and the host then receives null as the interface
          // information.
          retval = this.GetUserInterfaceControlName(v_state.Result1, v_state.Result2);
        }
        catch (Exception myEx)
        {
          ex = myEx;
        }

        // An exception takes precedence over the return value and is handed on through the async
        // result instead of being thrown on this thread.
        if (ex != null)
        {
          result.SetAsCompleted(ex, false);//Exception
        }
        else
        {
          result.SetAsCompleted(retval, false);
        }

      }
      catch (Exception)
      { }
    }

    /// <summary>
    /// IQuaneVelControlInformation.BeginGetUserInterfaceInfo
    /// </summary>
    System.IAsyncResult PWID.Interfaces.IQuaneVelControlInformation.BeginGetUserInterfaceInfo(PWID.Enumerations.QuaneVelEnumUserinterfaceType typ, string typinfo, AsyncCallback callback, object state)
    {
      // The invoke id is left empty. The async result carries the host's callback and state, and
      // the remaining arguments are the hook's inputs.
      return clsAsyncResultFactory.StartAction(
        new clsActionParameterResult2<QuaneVelEnumUserinterfaceType, string>(new clsAsyncResult<QuaneVelUserInterfaceInformation>(callback, state), "", typ, typinfo)
        , this.Action_GetUserInterfaceInfo);
    }

    /// <summary>
    /// IQuaneVelControlInformation.EndGetUserInterfaceInfo
    /// </summary>
    PWID.Classes.QuaneVelUserInterfaceInformation PWID.Interfaces.IQuaneVelControlInformation.EndGetUserInterfaceInfo(IAsyncResult asyncResult)
    {
      return clsAsyncResultFactory.EndAction<QuaneVelUserInterfaceInformation>(asyncResult);
    }



    #endregion

    #region IQuaneVelAddinKernel
    #region IQuaneVelAddinKernel Member
    /// <summary>
    /// IQuaneVelAddinKernel.AddinTyp
    /// </summary>
    PWID.Enumerations.QuaneVelEnumAddinTyp PWID.Interfaces.IQuaneVelAddinKernel.AddinTyp
    {
      get { return this.m_AddinTyp; }
    }
    #endregion

    #region IQuaneVelAddinKernel.BeginGetMenu, IQuaneVelAddinKernel.EndGetMenu
    /// <summary>
    /// Action für Interface-Methode IQuaneVelAddinKernel.BeginGetMenu.
    /// </summary>
    /// <param name="state">Von BeginGetMenu an den Konstruktor GetMenu übergebene Info.</param>
    private void Action_GetMenu(object state)
    {
      try
      {
        clsActionParameterResult2<PWID.Enumerations.QuaneVelEnumMenuTyp, PWID.Interfaces.IQuaneVelProjectNode> v_state =
          state as clsActionParameterResult2<PWID.Enumerations.QuaneVelEnumMenuTyp, PWID.Interfaces.IQuaneVelProjectNode>;

        clsAsyncResult<ReadOnlyCollection<QuaneVelMenuItem>> result =
          v_state.AsyncResult as clsAsyncResult<ReadOnlyCollection<QuaneVelMenuItem>>;

        //ohne Result als Fehler von Derived
        Exception ex = null;
        List<QuaneVelMenuItem> retval = null;
        try
        {
          retval = new List<QuaneVelMenuItem>();
          // Derived classes add entries to the supplied list, and that same list is what gets
          // returned.
          this.SetMenu(retval, v_state.Result1, v_state.Result2);
          // An empty menu is reported as null, not as an empty collection, so the host gets null
          // when an override adds nothing.
          if (retval.Count == 0)
          {
            retval = null;
          }
        }
        catch (Exception myEx)
        {
          ex = myEx;
        }

        if (ex != null)
        {
          result.SetAsCompleted(ex, false);//Exception
        }
        else if (retval != null)
        {
          // The list is wrapped read-only so the host cannot change it through the returned
          // collection.
          result.SetAsCompleted(retval.AsReadOnly(), false);
        }
        else
        {
          // null binds to the typed SetAsCompleted of clsAsyncResult, which the compiler prefers
          // over the base overload. The call therefore completes successfully with a null result,
          // not with an error.
          result.SetAsCompleted(null, false);
        }

      }
      catch (Exception)
      { }
    }

    /// <summary>
    /// IQuaneVelAddinKernel.BeginGetMenu
    /// </summary>
    System.IAsyncResult PWID.Interfaces.IQuaneVelAddinKernel.BeginGetMenu(PWID.Enumerations.QuaneVelEnumMenuTyp typ, PWID.Interfaces.IQuaneVelProjectNode node, AsyncCallback callback, object state)
    {
      return clsAsyncResultFactory.StartAction(
        new clsActionParameterResult2<QuaneVelEnumMenuTyp, IQuaneVelProjectNode>(new clsAsyncResult<ReadOnlyCollection<QuaneVelMenuItem>>(callback, state), "", typ, node)
        , this.Action_GetMenu);
    }

    /// <summary>
    /// IQuaneVelAddinKernel.EndGetMenu
    /// </summary>
    System.Collections.ObjectModel.ReadOnlyCollection<PWID.Classes.QuaneVelMenuItem> PWID.Interfaces.IQuaneVelAddinKernel.EndGetMenu(IAsyncResult asyncResult)
    {
      return clsAsyncResultFactory.EndAction<ReadOnlyCollection<QuaneVelMenuItem>>(asyncResult);
    }

    #endregion

    #region IQuaneVelAddinKernel.BeginInitialise, IQuaneVelAddinKernel.EndInitialise
    /// <summary>
    /// Action für Interface-Methode IQuaneVelAddinKernel.BeginInitialise.
    /// </summary>
    /// <param name="state">Von BeginInitialise an den Konstruktor Initialize übergebene Info.</param>
    private void Action_Initialise(object state)
    {
      try
      {
        // The cast type must match what BeginInitialise built. Otherwise v_state is null, and the
        // outer catch drops the call without completing the async result.
        clsActionParameterResult1<IQuaneVelUIKernel> v_state =
          state as clsActionParameterResult1<IQuaneVelUIKernel>;
        clsAsyncResult<bool> result =
          v_state.AsyncResult as clsAsyncResult<bool>;

        //ohne Result als Fehler von Derived
        Exception ex = null;
        bool retval = false;
        try
        {
          // The kernel is stored before InitializeObject runs so overrides can already use
          // UIKernel. It stays set even if InitializeObject returns false or throws.
          this.m_UIKernel = v_state.Result1;
          retval = this.InitializeObject();
        }
        catch (Exception myEx)
        {
          ex = myEx;
        }

        if (ex != null)
        {
          result.SetAsCompleted(ex, false);//Exception
        }
        else
        {
          result.SetAsCompleted(retval, false);
        }

      }
      catch (Exception)
      { }
    }

    /// <summary>
    /// IQuaneVelAddinKernel.BeginInitialise
    /// </summary>
    System.IAsyncResult PWID.Interfaces.IQuaneVelAddinKernel.BeginInitialise(PWID.Interfaces.IQuaneVelUIKernel kernel, AsyncCallback callback, object state)
    {
      return clsAsyncResultFactory.StartAction(
        new clsActionParameterResult1<IQuaneVelUIKernel>(new clsAsyncResult<bool>(callback, state), "", kernel)
        , this.Action_Initialise);
    }

    /// <summary>
    /// IQuaneVelAddinKernel.EndInitialise
    /// </summary>
    bool PWID.Interfaces.IQuaneVelAddinKernel.EndInitialise(IAsyncResult asyncResult)
    {
      return clsAsyncResultFactory.EndActionBool(asyncResult);
    }

    #endregion

    #region IQuaneVelAddinKernel.BeginSetLanguage, IQuaneVelAddinKernel.EndSetLanguage
    /// <summary>
    /// Action für Interface-Methode IQuaneVelAddinKernel.BeginSetLanguage.
    /// </summary>
    /// <param name="state">Von BeginSetLanguage an den Konstruktor SetLanguage übergebene Info.</param>
    private void Action_SetLanguage(object state)
    {
      try
      {
        clsActionParameterResult1<int> v_state =
          state as clsActionParameterResult1<int>;
        clsAsyncResult<bool> result =
          v_state.AsyncResult as clsAsyncResult<bool>;

        //ohne Result als Fehler von Derived
        Exception ex = null;
        bool retval = false;
        try
        {
          // The language follows the same order: Language already returns the new id inside
          // OnLanguage, and the id remains set if OnLanguage throws.
          this.m_Language = v_state.Result1;
          this.OnLanguage();
          // The result is true whenever OnLanguage returns without an exception.
          retval = true;
        }
        catch (Exception myEx)
        {
          ex = myEx;
        }

        if (ex != null)
        {
          result.SetAsCompleted(ex, false);//Exception
        }
        else
        {
          result.SetAsCompleted(retval, false);
        }

      }
      catch (Exception)
      { }
    }

    /// <summary>
    /// IQuaneVelAddinKernel.BeginSetLanguage
    /// </summary>
    System.IAsyncResult PWID.Interfaces.IQuaneVelAddinKernel.BeginSetLanguage(int languageid, AsyncCallback callback, object state)
    {
      return clsAsyncResultFactory.StartAction(
        new clsActionParameterResult1<int>(new clsAsyncResult<bool>(callback, state), "", languageid)
        , this.Action_SetLanguage);
    }

    /// <summary>
    /// IQuaneVelAddinKernel.EndSetLanguage
    /// </summary>
    bool PWID.Interfaces.IQuaneVelAddinKernel.EndSetLanguage(IAsyncResult asyncResult)
    {
      return clsAsyncResultFactory.EndActionBool(asyncResult);
    }

    #endregion

    #region IQuaneVelAddinKernel.BeginStartApplication, IQuaneVelAddinKernel.EndStartApplication
    /// <summary>
    /// Action für Interface-Methode IQuaneVelAddinKernel.BeginStartApplication.
    /// </summary>
    /// <param name="state">Von BeginStartApplication an den Konstruktor StartApplication übergebene Info.</param>
    private void Action_StartApplication(object state)
    {
      try
      {
        clsActionParameterResult2<PWID.Enumerations.QuaneVelEnumUserinterfaceType, string> v_state =
          state as clsActionParameterResult2<PWID.Enumerations.QuaneVelEnumUserinterfaceType, string>;
        clsAsyncResult<string> result =
          v_state.AsyncResult as clsAsyncResult<string>;

        //ohne Result als Fehler von Derived
        Exception ex = null;
        string retval = "";
        try
        {
          retval = this.OnStartApplication(v_state.Result1, v_state.Result2);
        }
        catch (Exception myEx)
        {
          ex = myEx;
        }

        if (ex != null)
        {
          result.SetAsCompleted(ex, false);//Exception
        }
        else
        {
          result.SetAsCompleted(retval, false);
        }

      }
      catch (Exception)
      { }
    }

    /// <summary>
    /// IQuaneVelAddinKernel.BeginStartApplication
    /// </summary>
    System.IAsyncResult PWID.Interfaces.IQuaneVelAddinKernel.BeginStartApplication(PWID.Enumerations.QuaneVelEnumUserinterfaceType typ, string typinfo, AsyncCallback callback, object state)
    {
      return clsAsyncResultFactory.StartAction(
        new clsActionParameterResult2<QuaneVelEnumUserinterfaceType,string>(new clsAsyncResult<string>(callback, state), "", typ, typinfo)
        , this.Action_StartApplication);
    }

    /// <summary>
    /// IQuaneVelAddinKernel.EndStartApplication
    /// </summary>
    string PWID.Interfaces.IQuaneVelAddinKernel.EndStartApplication(IAsyncResult asyncResult)
    {
      return clsAsyncResultFactory.EndActionString(asyncResult);
    }

    #endregion

    #region IQuaneVelAddinKernel.BeginTerminateApplication, IQuaneVelAddinKernel.EndTerminateApplication
    /// <summary>
    /// Action für Interface-Methode IQuaneVelAddinKernel.BeginTerminateApplication.
    /// </summary>
    /// <param name="state">Von BeginTerminateApplication an den Konstruktor TerminateApplication übergebene Info.</param>
    private void Action_TerminateApplication(object state)
    {
      try
      {
        clsActionParameterResult1<string> v_state =
          state as clsActionParameterResult1<string>;
        clsAsyncResult<bool> result =
          v_state.AsyncResult as clsAsyncResult<bool>;

        //ohne Result als Fehler von Derived
        Exception ex = null;
        bool retval = false;
        try
        {
          // The base OnTerminateApplication returns false, so without an override every terminate
          // request reports failure.
          retval = this.OnTerminateApplication(v_state.Result1);
        }
        catch (Exception myEx)
        {
          ex = myEx;
        }

        if (ex != null)
        {
          result.SetAsCompleted(ex, false);//Exception
        }
        else
        {
          result.SetAsCompleted(retval, false);
        }

      }
      catch (Exception)
      { }
    }

    /// <summary>
    /// IQuaneVelAddinKernel.BeginTerminateApplication
    /// </summary>
    System.IAsyncResult PWID.Interfaces.IQuaneVelAddinKernel.BeginTerminateApplication(string refid, AsyncCallback callback, object state)
    {
      return clsAsyncResultFactory.StartAction(
        new clsActionParameterResult1<string>(new clsAsyncResult<bool>(callback, state), "", refid)
        , this.Action_TerminateApplication);
    }

    /// <summary>
    /// IQuaneVelAddinKernel.EndTerminateApplication
    /// </summary>
    bool PWID.Interfaces.IQuaneVelAddinKernel.EndTerminateApplication(IAsyncResult asyncResult)
    {
      return clsAsyncResultFactory.EndActionBool(asyncResult);
    }

    #endregion

    #region IQuaneVelAddinKernel.BeginUnload, IQuaneVelAddinKernel.EndUnload
    /// <summary>
    /// Action für Interface-Methode IQuaneVelAddinKernel.BeginUnload.
    /// </summary>
    /// <param name="state">Von BeginUnload an den Konstruktor Unload übergebene Info.</param>
    private void Action_Unload(object state)
    {
      try
      {
        clsActionParameter v_state =
          state as clsActionParameter;
        clsAsyncResult<bool> result =
          v_state.AsyncResult as clsAsyncResult<bool>;

        //ohne Result als Fehler von Derived
        Exception ex = null;
        bool retval = false;
        try
        {
          // Once the add-in is disposed, UnloadObject is skipped and the host receives false.
          if (!this.IsDisposed)
          {
            retval = this.UnloadObject();
          }
        }
        catch (Exception myEx)
        {
          ex = myEx;
        }

        if (ex != null)
        {
          result.SetAsCompleted(ex, false);//Exception
        }
        else
        {
          result.SetAsCompleted(retval, false);
        }

      }
      catch (Exception)
      { }
    }

    /// <summary>
    /// IQuaneVelAddinKernel.BeginUnload
    /// </summary>
    System.IAsyncResult PWID.Interfaces.IQuaneVelAddinKernel.BeginUnload(AsyncCallback callback, object state)
    {
      // Unload has no argument, so the plain clsActionParameter is used, and Action_Unload casts
      // back to exactly that type.
      return clsAsyncResultFactory.StartAction(
        new clsActionParameter(new clsAsyncResult<bool>(callback, state), "")
        , this.Action_Unload);
    }

    /// <summary>
    /// IQuaneVelAddinKernel.EndUnload
    /// </summary>
    bool PWID.Interfaces.IQuaneVelAddinKernel.EndUnload(IAsyncResult asyncResult)
    {
      return clsAsyncResultFactory.EndActionBool(asyncResult);
    }

    #endregion

    #region IQuaneVelAddinKernel.Language
    /// <summary>
    /// IQuaneVelAddinKernel.Language
    /// </summary>
    int PWID.Interfaces.IQuaneVelAddinKernel.Language
    {
      get
      {
        return this.m_Language;
      }
    }

    #endregion

    #region IQuaneVelAddinKernel.MenuChangedEvent
    /// <summary>
    /// Event vom Typ QuaneVelMenuChangedArgs
    /// </summary>
    private EventHandler<QuaneVelEventMenuChangedArgs> m_MenuChangedEvent;
    /// <summary>
    /// Event vom Typ QuaneVelMenuChangedArgs
    /// </summary>
    event EventHandler<QuaneVelEventMenuChangedArgs> PWID.Interfaces.IQuaneVelAddinKernel.MenuChangedEvent
    {
      add
      {
        // Explicit accessors serialise subscribing and unsubscribing on this instance's lock.
        lock (this)
        {
          this.m_MenuChangedEvent += value;
        }
      }
      remove
      {
        lock (this)
        {
          this.m_MenuChangedEvent -= value;
        }
      }
    }
    #endregion
    #endregion

    #region Classhandling
    /// <summary>
    /// Löst Event IQuaneVelAddinKernel.MenuChangedEvent aus.
    /// </summary>
    /// <param name="typ">Menü-Typ</param>
    /// <param name="projnode">Projektknoten falls vorhanden.</param>
    protected void OnMenuChangedEvent(QuaneVelEnumMenuTyp typ, IQuaneVelProjectNode projnode)
    {
      // The delegate is copied to a local first, so a handler removed on another thread between
      // the null check and the call cannot make the field null under it.
      EventHandler<QuaneVelEventMenuChangedArgs> handler = this.m_MenuChangedEvent;
      if (handler != null)
      {
        handler(this, new QuaneVelEventMenuChangedArgs(typ, projnode));
      }
    }

    /// <summary>
    /// Setzt QuaneVelDescriptior.
    /// </summary>
    /// <param name="version">Versionsbezeichnung.</param>
    protected void SetQuaneVelDescriptor(string version)
    {
      this.SetQuaneVelDescriptor(PWID.Enumerations.QuaneVelEnumObjectTyp.AddinKernel, version);
    }

    /// <summary>
    /// Wird von dem BeginMethoden-Actions aufgerufen (Handling für Initialisierung). 
    /// </summary>
    /// <returns>true, wenn alles OK.</returns>
    protected virtual bool InitializeObject()
    {
      // The default hooks behave as follows: initialise and unload succeed, a language change does
      // nothing, start returns an empty reference, terminate fails, and no menu entries are added.
      return true;
    }
    /// <summary>
    /// Wird von dem BeginMethoden-Actions aufgerufen (Handling für Unload). 
    /// </summary>
    /// <returns>true, wenn alles OK.</returns>
    protected virtual bool UnloadObject()
    {
      return true;
    }
    /// <summary>
    /// Wird von dem Actions-Methoden für Sprach-Change aufgerufen.
    /// </summary>
    protected virtual void OnLanguage()
    { }

    /// <summary>
    /// Wird von dem BeginMethoden-Actions aufgerufen (Handling zum Start der Anwendung). 
    /// </summary>
    /// <param name="typ">Die Ressourcedetails und übergebene Information.</param>
    /// <param name="typinfo">Resourcen-Informations.</param>
    /// <returns>PW Ressource Referenz.</returns>
    protected virtual string OnStartApplication(PWID.Enumerations.QuaneVelEnumUserinterfaceType typ, string typinfo)
    {
      return "";
    }
    /// <summary>
    /// Wird von den BeginMethoden-Actions aufgerufen (Handling zum Beenden der Anwendung). 
    /// </summary>
    /// <param name="refid">Die Anwendung</param>
    /// <returns>true, wenn alles OK.</returns>
    protected virtual bool OnTerminateApplication(string refid)
    {
      return false;
    }

    /// <summary>
    /// Wird von den BeginMethode des Actions aufgerufen (Handling für Menu). 
    /// </summary>
    /// <param name="menu">Collection vom Typ QuaneVelMenuItem.</param>
    /// <param name="typ">Menü-Typ</param>
    /// <param name="node">Projekt-Node falls vorhanden.</param>
    protected virtual void SetMenu(List<PWID.Classes.QuaneVelMenuItem> menu, PWID.Enumerations.QuaneVelEnumMenuTyp typ, PWID.Interfaces.IQuaneVelProjectNode node)
    {
      //keine Funktion in clsBaseClass
    }
    /// <summary>
    /// Wird von den BeginMethode des Actions aufgerufen (Handling für UserInterfaceControlÜbergabe). 
    /// </summary>
    /// <param name="typ">Typ für IQuaneVelWindow, IQuaneVelForm oder IQuaneVelUserControl Ergänzungen (a.k.a. CTRL_RES_TYP).</param>
    /// <param name="typinfo">Von der Anwendung vorgegebene Info als Ergänzung zum Ressourcen-Typ.</param>
    /// <returns>QuaneVelUserInterfaceInformation oder null</returns>
    protected virtual QuaneVelUserInterfaceInformation GetUserInterfaceControlName(PWID.Enumerations.QuaneVelEnumUserinterfaceType typ, string typinfo)
    {
      QuaneVelUserInterfaceInformation retval = null;
      Assembly ass;
      // Only the about box is provided here. Every other type yields null unless a derived class
      // overrides this method.
      switch (typ)
      {
        case QuaneVelEnumUserinterfaceType.About:
          ass =System.Reflection.Assembly.GetAssembly(typeof(PWBaseAddin.Controls.ctrlPWAddinAboutBox));
          // The information string is the assembly file path, a '|', and the full type name of the
          // control.
          retval = new QuaneVelUserInterfaceInformation(ass.Location + "|PWBaseAddin.Controls.ctrlPWAddinAboutBox");
          break;
      }
      return retval;
    }


    /// <summary>
    /// Zeigt eine MessageBox oder informiert den Kernel, dass eine MessageBox gezeigt werden soll. Nicht-UI Funktion.
    /// </summary>
    /// <param name="message">Der Nachrichtentext.</param>
    /// <param name="title">Der Titel der MessageBox.</param>
    /// <param name="typ">Die Typen der Buttons und des Icons.</param>
    /// <returns>PWID.Enumerations.QuaneVelEnumMessageReturn</returns>
    public PWID.Enumerations.QuaneVelEnumMessageReturn MessageBox(string message, string title, PWID.Enumerations.QuaneVelEnumMessageTypes typ)
    {
      QuaneVelEnumMessageReturn ret = PWID.Enumerations.QuaneVelEnumMessageReturn.Abort;
      // With a UI kernel the box is delegated to the host. Only without one is a Windows Forms
      // message box shown directly on the calling thread.
      if (this.m_UIKernel != null)
      {
        // This invoke id keeps the GUID's default lowercase form, unlike the upper-case id used
        // when closing UI.
        string v_invokeID = "{" + Guid.NewGuid().ToString() + "}";

        IAsyncResult result = this.m_UIKernel.BeginShowMessageBox(v_invokeID, this, message, title, typ, null, null);
        if (result != null)
        {
          // End is called straight after Begin, so this method returns only after the host has
          // finished the message box. If Begin returns null, the initial Abort is returned.
          ret = this.m_UIKernel.EndShowMessageBox(result);
        }
      }
      else
      {
        // OK is zero in MessageBoxButtons, so OR-ing a single button flag onto it yields exactly
        // that button set.
        MessageBoxButtons buttons = MessageBoxButtons.OK;
        // Zero means no options.
        MessageBoxOptions options = 0;
        MessageBoxIcon icon = MessageBoxIcon.None;
        MessageBoxDefaultButton defaultButton = MessageBoxDefaultButton.Button1;

        if ((typ & PWID.Enumerations.QuaneVelEnumMessageTypes.MB_RTLREADING) == PWID.Enumerations.QuaneVelEnumMessageTypes.MB_RTLREADING)
        {
          options |= MessageBoxOptions.RtlReading;
        }
        if ((typ & PWID.Enumerations.QuaneVelEnumMessageTypes.MB_RIGHT) == PWID.Enumerations.QuaneVelEnumMessageTypes.MB_RIGHT)
        {
          options |= MessageBoxOptions.RightAlign;
        }
        if ((typ & PWID.Enumerations.QuaneVelEnumMessageTypes.MB_SETFOREGROUND) == PWID.Enumerations.QuaneVelEnumMessageTypes.MB_SETFOREGROUND)
        {
          options |= MessageBoxOptions.DefaultDesktopOnly;
        }
        if ((typ & PWID.Enumerations.QuaneVelEnumMessageTypes.MB_SERVICE_NOTIFICATION) == PWID.Enumerations.QuaneVelEnumMessageTypes.MB_SERVICE_NOTIFICATION)
        {
          options |= MessageBoxOptions.ServiceNotification;
        }
        if ((typ & PWID.Enumerations.QuaneVelEnumMessageTypes.Default3) == PWID.Enumerations.QuaneVelEnumMessageTypes.Default3)
        {
          defaultButton = MessageBoxDefaultButton.Button3;
        }
        // If both default-button flags match, this later check wins and Button2 is used.
        if ((typ & PWID.Enumerations.QuaneVelEnumMessageTypes.Default2) == PWID.Enumerations.QuaneVelEnumMessageTypes.Default2)
        {
          defaultButton = MessageBoxDefaultButton.Button2;
        }
        // Only one icon is used. The checks run in the order Information, Warning, Question,
        // Error, and the first match wins.
        if ((typ & PWID.Enumerations.QuaneVelEnumMessageTypes.Information) == PWID.Enumerations.QuaneVelEnumMessageTypes.Information)
        {
          icon = MessageBoxIcon.Asterisk;
        }
        else if ((typ & PWID.Enumerations.QuaneVelEnumMessageTypes.Warning) == PWID.Enumerations.QuaneVelEnumMessageTypes.Warning)
        {
          icon = MessageBoxIcon.Exclamation;
        }
        else if ((typ & PWID.Enumerations.QuaneVelEnumMessageTypes.Question) == PWID.Enumerations.QuaneVelEnumMessageTypes.Question)
        {
          icon = MessageBoxIcon.Question;
        }
        else if ((typ & PWID.Enumerations.QuaneVelEnumMessageTypes.vbCritical) == PWID.Enumerations.QuaneVelEnumMessageTypes.vbCritical)
        {
          icon = MessageBoxIcon.Hand;
        }
        if ((typ & PWID.Enumerations.QuaneVelEnumMessageTypes.RetryCancel) == PWID.Enumerations.QuaneVelEnumMessageTypes.RetryCancel)
        {
          buttons |= MessageBoxButtons.RetryCancel;
        }
        if ((typ & PWID.Enumerations.QuaneVelEnumMessageTypes.YesNo) == PWID.Enumerations.QuaneVelEnumMessageTypes.YesNo)
        {
          buttons |= MessageBoxButtons.YesNo;
        }
        if ((typ & PWID.Enumerations.QuaneVelEnumMessageTypes.YesNoCancel) == PWID.Enumerations.QuaneVelEnumMessageTypes.YesNoCancel)
        {
          buttons |= MessageBoxButtons.YesNoCancel;
        }
        if ((typ & PWID.Enumerations.QuaneVelEnumMessageTypes.AbortRetryIgnore) == PWID.Enumerations.QuaneVelEnumMessageTypes.AbortRetryIgnore)
        {
          buttons |= MessageBoxButtons.AbortRetryIgnore;
        }
        if ((typ & PWID.Enumerations.QuaneVelEnumMessageTypes.OkCancel) == PWID.Enumerations.QuaneVelEnumMessageTypes.OkCancel)
        {
          buttons |= MessageBoxButtons.OKCancel;
        }

        DialogResult dr = System.Windows.Forms.MessageBox.Show(message, title, buttons, icon, defaultButton, options);
        // DialogResult values without a mapping, such as None, keep the initial Abort.
        switch (dr)
        {
          case DialogResult.Abort:
            ret = PWID.Enumerations.QuaneVelEnumMessageReturn.Abort;
            break;
          case DialogResult.Cancel:
            ret = PWID.Enumerations.QuaneVelEnumMessageReturn.Cancel;
            break;
          case DialogResult.Ignore:
            ret = PWID.Enumerations.QuaneVelEnumMessageReturn.Ignore;
            break;
          case DialogResult.No:
            ret = PWID.Enumerations.QuaneVelEnumMessageReturn.No;
            break;
          case DialogResult.OK:
            ret = PWID.Enumerations.QuaneVelEnumMessageReturn.Ok;
            break;
          case DialogResult.Retry:
            ret = PWID.Enumerations.QuaneVelEnumMessageReturn.Retry;
            break;
          case DialogResult.Yes:
            ret = PWID.Enumerations.QuaneVelEnumMessageReturn.Yes;
            break;
          default:
            break;
        }
      }

      return ret;
    }

    /// <summary>
    /// Gibt das IQuaneVelCatalogueNode Collection zurück.
    /// </summary>
    /// <returns>ReadOnlyCollection vom Typ IQuaneVelCatalogueNode.</returns>
    public ReadOnlyCollection<PWID.Interfaces.IQuaneVelCatalogueNode> GetDeviceCatalogueCollection()
    {
      ReadOnlyCollection<PWID.Interfaces.IQuaneVelCatalogueNode> reval = null;
      // Returns null when the add-in is disposed, when no kernel has been passed in through
      // BeginInitialise, or when the kernel exposes no QuaneVelKernel.
      if (!this.IsDisposed && this.m_UIKernel != null && this.m_UIKernel.QuaneVelKernel != null)
      {
        reval = this.m_UIKernel.QuaneVelKernel.Catalogue.Collection;
      }
      return reval;
    }
    /// <summary>
    /// Gibt das ProjectNode Collection zurück.
    /// </summary>
    /// <returns>ReadOnlyCollection vom Typ IQuaneVelProjectNode.</returns>
    public ReadOnlyCollection<PWID.Interfaces.IQuaneVelProjectNode> GetProjectNodeCollection()
    {
      ReadOnlyCollection<PWID.Interfaces.IQuaneVelProjectNode> reval = null;
      // The same null cases apply as for the device catalogue.
      if (!this.IsDisposed && this.m_UIKernel != null && this.m_UIKernel.QuaneVelKernel != null)
      {
        reval = this.m_UIKernel.QuaneVelKernel.Project.Collection;
      }
      return reval;
    }
    #endregion

    #region Properties
    /// <summary>
    /// Zugriff auf IQuaneVelUIKernel-Instanz.
    /// </summary>
    public PWID.Interfaces.IQuaneVelUIKernel UIKernel
    {
      // This is null until BeginInitialise has run and again after Dispose.
      get { return this.m_UIKernel; }
    }
    /// <summary>
    /// Zugriff auf die gerade aktive Sprache.
    /// </summary>
    public int Language
    {
      get { return this.m_Language; }
    }
    #endregion

    #region Descriptor
    /// <summary>
    /// Setzt die Daten des QuaneVelDescriptor.
    /// </summary>
    /// <param name="id">Id des Objektes.</param>
    /// <param name="objecttyp">Objecttyp.</param>
    /// <param name="version">Versionsangabe.</param>
    private void SetQuaneVelDescriptor(string id, PWID.Enumerations.QuaneVelEnumObjectTyp objecttyp, string version)
    {
      base.SetQuaneVelDescriptor(id, objecttyp, version);
    }

    /// <summary>
    /// Setzt die Daten des QuaneVelDescriptor.
    /// </summary>
    /// <param name="objecttyp">Objecttyp.</param>
    /// <param name="version">Versionsangabe.</param>
    private void SetQuaneVelDescriptor(PWID.Enumerations.QuaneVelEnumObjectTyp objecttyp, string version)
    {
      base.SetQuaneVelDescriptor(objecttyp, version);
    }

    #endregion
  }
}
