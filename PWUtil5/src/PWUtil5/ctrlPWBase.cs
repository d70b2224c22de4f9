/*
 * Hosts a user control for the kernel. Each Begin call packs its arguments with a new
 * AsyncResult<bool> into an ActionParameter. StartAction runs the matching Action method on the
 * control's thread, and Complete stores the hook's return value or exception in that result for
 * the End call to read. BeginInitialise supplies the window, source, UI type and info that the
 * protected properties and the Name and Icon defaults read, so these stay null or default before
 * it. BeginShow completes at once.
 */
using System;
using System.Drawing;
using System.Threading;
using System.Windows.Forms;
using PWID.Enumerations;
using PWID.EventArgs;
using PWID.Interfaces;

namespace PWUtil5
{
   /// <summary>
   /// Basis der Fenster-Steuerelemente: IQuaneVelControl für das Fenster (Wnd) des UI-Kernels.
   /// Die Aktionen laufen im GUI-Thread des Steuerelements; Unterklassen überschreiben
   /// OnInitialized, OnLanguage und OnUnload.
   /// </summary>
   public class ctrlPWBase : UserControl, IQuaneVelControl, IQuaneVelControl1, IQuaneVelDescriptor, IQuaneVelInfomation
   {
      private IQuaneVelWindow m_Wnd;
      private IQuaneVelDescriptor m_Source;
      private QuaneVelEnumUserinterfaceType m_UiTyp;
      private string m_UiTypInfo = "";
      private int m_Language;
      private string m_Id = "";
      /// <summary>
      /// Size.Empty means no standard size was set, and StandardSize then reports the control's
      /// current Size.
      /// </summary>
      private Size m_StandardSize = Size.Empty;

      public event EventHandler<QuaneVelEventCancelBaseArgs> RequestUnloadEvent;
      public event EventHandler<QuaneVelEventBaseArgs> StandardSizeChanged;

      protected IQuaneVelWindow Wnd { get { return m_Wnd; } }
      protected IQuaneVelDescriptor Source { get { return m_Source; } }
      protected QuaneVelEnumUserinterfaceType UiTyp { get { return m_UiTyp; } }
      protected string UiTypInfo { get { return m_UiTypInfo; } }

      /// <summary>LCID aus dem letzten BeginSetLanguage.</summary>
      public int Language { get { return m_Language; } }

      protected virtual bool OnInitialized() { return true; }
      protected virtual void OnLanguage() { }
      protected virtual bool OnUnload() { return true; }

      /// <summary>
      /// Handlers get the caller's args object, so anything they set on it is visible to the caller
      /// afterwards.
      /// </summary>
      protected void OnRequestUnloadEvent(QuaneVelEventCancelBaseArgs e)
      {
         if (RequestUnloadEvent != null) RequestUnloadEvent(this, e);
      }

      /// <summary>
      /// The size is stored before raising the event, so a handler already reads the new value
      /// through StandardSize.
      /// </summary>
      protected void SetStandardSize(Size size)
      {
         m_StandardSize = size;
         if (StandardSizeChanged != null) StandardSizeChanged(this, new QuaneVelEventBaseArgs());
      }

      #region IQuaneVelDescriptor, IQuaneVelInfomation
      protected virtual string IQuaneVelDescriptor_Id
      {
         get
         {
            // Same lazy id as in clsPWBase: the first read stores a new uppercase braced GUID.
            if (m_Id == "") m_Id = clsGuid.GetGuid();
            return m_Id;
         }
      }

      /// <summary>Ohne Überschreibung der Name der Quelle.</summary>
      public virtual string IQuaneVelInfomation_Name
      {
         // Before initialisation m_Source is null, so this falls back to the runtime type's name,
         // as it also does for a source without IQuaneVelInfomation.
         get { return m_Source is IQuaneVelInfomation ? ((IQuaneVelInfomation)m_Source).Name : GetType().Name; }
      }

      public virtual Icon IQuaneVelInfomation_Icon
      {
         get { return m_Source is IQuaneVelInfomation ? ((IQuaneVelInfomation)m_Source).Icon : null; }
      }

      string IQuaneVelDescriptor.Id { get { return IQuaneVelDescriptor_Id; } }
      /// <summary>
      /// Always Control; there is no virtual property to change it.
      /// </summary>
      QuaneVelEnumObjectTyp IQuaneVelDescriptor.ObjectTyp { get { return QuaneVelEnumObjectTyp.Control; } }
      string IQuaneVelDescriptor.Version { get { return GetType().Assembly.GetName().Version.ToString(); } }
      string IQuaneVelInfomation.Name { get { return IQuaneVelInfomation_Name; } }
      Icon IQuaneVelInfomation.Icon { get { return IQuaneVelInfomation_Icon; } }
      string IQuaneVelInfomation.Description { get { return ""; } }
      string IQuaneVelInfomation.Company { get { return ""; } }
      Icon IQuaneVelInfomation.CompanyIcon { get { return null; } }
      #endregion

      #region IQuaneVelControl
      /// <summary>Im GUI-Thread des Steuerelements, sonst (noch ohne Handle) sofort.</summary>
      private IAsyncResult StartAction(ActionParameter par, WaitCallback action)
      {
         // From another thread the action is only queued with BeginInvoke, and this returns before
         // it runs, so the caller gets the outcome through the End call. On the owning thread the
         // action runs here and the result is already complete on return.
         if (InvokeRequired) BeginInvoke(action, par);
         else action(par);
         return par.AsyncResult;
      }

      private static void Complete(ActionParameter par, Func<bool> action)
      {
         // The cast holds because every Begin call in this class creates an AsyncResult<bool>.
         AsyncResult<bool> ar = (AsyncResult<bool>)par.AsyncResult;
         bool ok;
         // An exception from the hook is stored in the result instead of escaping into the GUI
         // thread.
         try { ok = action(); }
         catch (Exception e) { ar.SetAsCompleted(e, false); return; }
         ar.SetAsCompleted(ok, false);
      }

      private void ActionInitialise(object state)
      {
         var par = (ActionParameterResult4<IQuaneVelWindow, IQuaneVelDescriptor, QuaneVelEnumUserinterfaceType, string>)state;
         Complete(par, () =>
         {
            // The fields are set before OnInitialized, so an override can already use Wnd, Source,
            // UiTyp and UiTypInfo. Its return value becomes EndInitialise's result.
            m_Wnd = par.Result1;
            m_Source = par.Result2;
            m_UiTyp = par.Result3;
            m_UiTypInfo = par.Result4;
            return OnInitialized();
         });
      }

      IAsyncResult IQuaneVelControl.BeginInitialise(IQuaneVelWindow wnd, IQuaneVelDescriptor srcobj, QuaneVelEnumUserinterfaceType typ, string typinfo, AsyncCallback callback, object state)
      {
         // The window, source, type and info travel as Result1 to Result4 in this order, and
         // ActionInitialise reads them back by these positions.
         return StartAction(new ActionParameterResult4<IQuaneVelWindow, IQuaneVelDescriptor, QuaneVelEnumUserinterfaceType, string>(new AsyncResult<bool>(callback, state), "", wnd, srcobj, typ, typinfo), ActionInitialise);
      }

      bool IQuaneVelControl.EndInitialise(IAsyncResult asyncResult) { return AsyncResultFactory.EndActionBool(asyncResult); }

      private void ActionSetLanguage(object state)
      {
         var par = (ActionParameterResult1<int>)state;
         Complete(par, () =>
         {
            // The language is stored before OnLanguage, so an override reads the new value through
            // Language. The result is true unless OnLanguage throws.
            m_Language = par.Result1;
            OnLanguage();
            return true;
         });
      }

      IAsyncResult IQuaneVelControl.BeginSetLanguage(int languageid, AsyncCallback callback, object state)
      {
         return StartAction(new ActionParameterResult1<int>(new AsyncResult<bool>(callback, state), "", languageid), ActionSetLanguage);
      }

      bool IQuaneVelControl.EndSetLanguage(IAsyncResult asyncResult) { return AsyncResultFactory.EndActionBool(asyncResult); }

      /// <summary>state: ActionParameter mit AsyncResult&lt;bool&gt;; Ergebnis ist OnUnload.</summary>
      protected virtual void ActionUnload(object state)
      {
         // Virtual so a subclass can replace the whole unload step. A replacement must still
         // complete the AsyncResult<bool> carried in state, as Complete does here.
         Complete((ActionParameter)state, OnUnload);
      }

      IAsyncResult IQuaneVelControl.BeginUnload(AsyncCallback callback, object state)
      {
         return StartAction(new ActionParameter(new AsyncResult<bool>(callback, state), ""), ActionUnload);
      }

      bool IQuaneVelControl.EndUnload(IAsyncResult asyncResult) { return AsyncResultFactory.EndActionBool(asyncResult); }

      /// <summary>
      /// Example: without any SetStandardSize call, a control that is 300 by 200 reports 300 by
      /// 200.
      /// </summary>
      Size IQuaneVelControl.StandardSize { get { return m_StandardSize.IsEmpty ? Size : m_StandardSize; } }

      IAsyncResult IQuaneVelControl1.BeginShow(AsyncCallback callback, object state)
      {
         // Showing needs no work, so the result is completed before it is returned, here with true
         // as the second argument, unlike the queued actions.
         AsyncResultNoResult ar = new AsyncResultNoResult(callback, state);
         ar.SetAsCompleted(null, true);
         return ar;
      }

      void IQuaneVelControl1.EndShow(IAsyncResult asyncResult) { AsyncResultFactory.EndAction(asyncResult); }
      #endregion
   }
}
