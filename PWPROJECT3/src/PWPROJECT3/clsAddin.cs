/*
 * Plugs a project-view addin into the host's UI kernel through the Begin/End asynchronous pattern.
 * Each Begin method packs its arguments and a fresh AsyncResult into a parameter object and hands
 * a private Action method to AsyncResultFactory.StartAction. That method unpacks the state, does
 * its work inside try, and completes the AsyncResult with either the result or the caught
 * exception, which the matching End method then collects. Initialise must run first because it
 * fills the kernel, language and event fields the other actions use, and Unload clears them again.
 * A profile string is cached between the attached project-view control, SetInformation and
 * new-project events, and window-load events drive re-showing the project view.
 */
using PWUtil5;
using PWCommon;
using PWID;
using PWID.Classes;
using PWID.Enumerations;
using PWID.EventArgs;
using PWID.Interfaces;
using System;
using System.Collections.ObjectModel;
using System.Threading;

namespace PWPROJECT3
{
	/// <summary>
	/// ProjectView Addin
	/// </summary>
    public class clsAddin : clsPWBase, IQuaneVelAddinKernel, IQuaneVelControlInformation, IQuaneVelProfileInformation
    {
        /// <summary>
        /// Guards only SetProfileInfoInterface, so attaching and detaching the project view run one
        /// at a time.
        /// </summary>
        private object m_LockObject = new object();
        /// <summary>
        /// Localised display name filled by ActionSetLanguage; while it is empty, the Name property
        /// falls back to the base class.
        /// </summary>
        private string m_NameStr = "";

        private IQuaneVelSystemInformation m_QuaneVel;
        private clsLanguage m_MainLanguage;
        private IQuaneVelUIKernel m_PWPOUiKernel;
        private IQuaneVelKernel m_PWBO;
        private ctrlProjectView m_ProjectView;

        /// <summary>
        /// Id of the project-view window that ReactivateProjectView looks up in the kernel's window
        /// collection.
        /// </summary>
        private string m_ProjectViewWndId = "";
        /// <summary>
        /// Id requested through ReactivateProjectView that is still waiting for a matching
        /// window-load event; it is reset to empty after a match.
        /// </summary>
        private string m_ShowProjNodeWndId = "";
        /// <summary>
        /// InvokeId of the latest window-load event, compared against the pending request.
        /// </summary>
        private string m_OnShowProjNodeWndId = "";

		/// <summary>
		/// Cached profile string: filled from the control on detach or in GetInformation, replaced
		/// by SetInformation, and emptied by a new project.
		/// </summary>
		private string m_ProfileInfoDataStream = "";

		//************* 
		// class Methods

		public clsAddin()
			: base()
		{
		}


		/// <summary>
		/// Call with the control to attach it and with null to detach it. On detach the control's
		/// profile information is copied into the cache before the reference is dropped, so
		/// GetInformation can still return it afterwards. Attaching, or replacing one control with
		/// another, takes no snapshot.
		/// </summary>
		internal void SetProfileInfoInterface(ctrlProjectView projectview)
		{
			// 20. 08. 08 : memory-management
			lock (m_LockObject)
			{
				if (this.m_ProjectView != null && projectview == null)
				{
					m_ProfileInfoDataStream = this.m_ProjectView.GetProfileInformation();
				}

				m_ProjectView = projectview;
			}
		}

		internal string ProfileInfoDataStream
		{
			get
			{
				// 20. 08. 08 : memory-management
				return m_ProfileInfoDataStream;
			}
		}

		/// <summary>
		/// These references are null before Initialise has run and again after Unload.
		/// </summary>
		internal IQuaneVelUIKernel PWPOUiKernel
		{
			get
			{
				// 20. 08. 08 : memory-management
				return m_PWPOUiKernel;
			}
		}

		internal IQuaneVelKernel PWBO
		{
			get
			{
				// 20. 08. 08 : memory-management
				return m_PWBO;
			}
		}

		internal clsLanguage MainLanguage
		{
			get
			{
				// 20. 08. 08 : memory-management
				return m_MainLanguage;
			}
		}

		/// <summary>
		/// Stores the window id used by ReactivateProjectView, then raises MenuChangedEvent for the
		/// PROJECTVIEW menu with null as the second argument when a handler is subscribed.
		/// </summary>
		internal string ProjectViewWndId
		{
			set
			{
				PWDebug.TraceIn();
				// 20. 08. 08 : memory-management
				this.m_ProjectViewWndId = value;

				
				if (this.MenuChangedEvent != null)
				{
					this.MenuChangedEvent(this, new QuaneVelEventMenuChangedArgs(QuaneVelEnumMenuTyp.PROJECTVIEW, null));
				}
				PWDebug.TraceOut();
			}
		}

		/// <summary>
		/// Re-shows the project-view window once a requested window id and a window-load InvokeId
		/// agree, whichever of the two arrives first. Example: a call with "A" before any load of
		/// "A" only stores "A". When the load event with InvokeId "A" arrives,
		/// UiKernel_WindowLoadEvent records it and calls back here with the stored "A", which now
		/// matches.
		/// </summary>
		internal void ReactivateProjectView(string showWindowId)
		{
			PWDebug.TraceIn();
			this.m_ShowProjNodeWndId = showWindowId;
			// An empty id only clears the pending request.
			if (this.m_ShowProjNodeWndId.Length > 0)
			{
				if (this.m_ShowProjNodeWndId == this.m_OnShowProjNodeWndId)
				{
					// Both ids are cleared before showing, so the same pair cannot trigger a
					// second show.
					this.m_ShowProjNodeWndId = "";
					this.m_OnShowProjNodeWndId = "";
					foreach (IQuaneVelWindow WndItem in m_PWPOUiKernel.WindowCollection)
					{
						if (WndItem.Id == this.m_ProjectViewWndId)
						{
							// Each show request gets a fresh GUID, and the window reopens with the
							// source and UI type of its existing entry. Only the first window
							// carrying the project-view id is used.
							m_PWPOUiKernel.BeginShowWindow(clsGuid.GetGuid(false), WndItem.Source, WndItem.UiTyp, WndItem.UiTypInfo, null, null);
							break;
						}
					}
				}
			}
			PWDebug.TraceOut();
		}

		/// <summary>
		/// Returns the localised name once SetLanguage has filled it, otherwise the base class
		/// name.
		/// </summary>
		protected override string IQuaneVelInfomation_Name
		{
			get
			{
				// 20. 08. 08 : memory-management

				string result;
				// 20. 08. 08 : memory-management
				if (this.m_NameStr != "")
				{
					result = this.m_NameStr;
				}
				else
				{
					result = base.IQuaneVelInfomation_Name;
				}

				return result;
			}
		}

		/// <summary>
		/// Identifies the addin by the fixed class id from Consts.
		/// </summary>
		protected override string IQuaneVelDescriptor_id
		{
			get
			{
				// 20. 08. 08 : memory-management
				return Consts.CCLASSID_ADDIN;
			}
		}

		protected override QuaneVelEnumObjectTyp IQuaneVelDescriptor_ObjectTyp
		{
			get
			{
				// 20. 08. 08 : memory-management
				return QuaneVelEnumObjectTyp.ADDIN;
			}
		}

		//********* 
		//  Properties
		public QuaneVelEnumAddinTyp AddinTyp
		{
			get
			{
				// 20. 08. 08 : memory-management
				return QuaneVelEnumAddinTyp.CLIENT;
			}
		}

		/// <summary>
		/// The callback is never invoked and no IAsyncResult is produced, so EndGetMenu is reached
		/// with null.
		/// </summary>
		public IAsyncResult BeginGetMenu(QuaneVelEnumMenuTyp typ, IQuaneVelProjectNode node, AsyncCallback callback, object state)
		{
			return null; // no menu
		}

		public ReadOnlyCollection<QuaneVelMenuItem> EndGetMenu(IAsyncResult asyncResult)
		{
			return null; // no menu
		}

		/// <summary>
		/// Runs the initialisation queued by BeginInitialise, and the order of its steps matters.
		/// The system information must be read from the UI kernel before clsLanguage is built from
		/// it, and m_PWBO must be set before its Action events can be subscribed. If a step throws,
		/// the later steps are skipped and the fields already set stay set. In that case the
		/// exception is passed to the AsyncResult instead of true.
		/// </summary>
		private void ActionInitialise(object state)
		{
			PWDebug.TraceIn();
			bool result = false;

			// 20. 08. 08 : memory-management
			ActionParameterResult1<IQuaneVelUIKernel> args = (ActionParameterResult1<IQuaneVelUIKernel>)state;
			AsyncResult<bool> asyncres = (AsyncResult<bool>)args.AsyncResult;
			Exception failed = null;

			try
			{
				this.m_PWPOUiKernel = args.Result1;
				this.m_QuaneVel = this.m_PWPOUiKernel.SystemInformation;
				this.m_PWPOUiKernel.WindowLoadEvent += new EventHandler<QuaneVelEventWindowArgs>(UiKernel_WindowLoadEvent);
				this.m_PWBO = this.m_PWPOUiKernel.QuaneVelKernel;
				// set language ressource
				this.m_MainLanguage = new clsLanguage(this.m_QuaneVel, "PWPROJECT3LNG", "PWPROJECT3ENG.CHM", "", "", 0);

				this.m_PWBO.Action.NewProjectEvent += new EventHandler<QuaneVelEventActionProjectArgs>(Action_NewProjectEvent);

				result = true;
			}
			catch (Exception ex)
			{
				failed = ex;
			}

			if (failed != null)
			{
				asyncres.SetAsCompleted(failed, false);
			}
			else
			{
				asyncres.SetAsCompleted(result, false);
			}
			PWDebug.TraceOut();
		}

		public IAsyncResult BeginInitialise(IQuaneVelUIKernel kernel, AsyncCallback callback, object state)
		{
			// The kernel travels as Result1 of the parameter object, and the IAsyncResult returned
			// is the AsyncResult created here.
			return AsyncResultFactory.StartAction(new ActionParameterResult1<IQuaneVelUIKernel>(new AsyncResult<bool>(callback, state), "", kernel), new WaitCallback(this.ActionInitialise));
		}

		public bool EndInitialise(IAsyncResult asyncResult)
		{
			return AsyncResultFactory.EndActionBool(asyncResult);
		}

		/// <summary>
		/// Returns 0 until Initialise has created the language object, and again after Unload has
		/// cleared it.
		/// </summary>
		public int Language
		{
			get
			{
				int lang = 0;
				// 20. 08. 08 : memory-management
				if (this.m_MainLanguage != null)
				{
					lang = this.m_MainLanguage.SelectedLCID;
				}
				return lang;
			}
		}

		public event EventHandler<QuaneVelEventMenuChangedArgs> MenuChangedEvent;

		/// <summary>
		/// Needs m_MainLanguage from Initialise; if it is called earlier, the resulting exception
		/// is caught and delivered through the AsyncResult. After switching the LCID, it reloads
		/// the addin name from section and key "clsAddin", falling back to "Project view".
		/// </summary>
		private void ActionSetLanguage(object state)
		{
			PWDebug.TraceIn();
			bool result = false;

			// 20. 08. 08 : memory-management
			ActionParameterResult1<int> args = (ActionParameterResult1<int>)state;
			AsyncResult<bool> asyncres = (AsyncResult<bool>)args.AsyncResult;
			Exception failed = null;

			try
			{
				string section = "";
				section = "clsAddin";
				this.m_MainLanguage.SetLanguageLcid(args.Result1, false);

				this.m_NameStr = this.m_MainLanguage.GetString(section, section, "Project view");

				result = true;
			}
			catch (Exception ex)
			{
				failed = ex;
			}

			if (failed != null)
			{
				asyncres.SetAsCompleted(failed, false);
			}
			else
			{
				asyncres.SetAsCompleted(result, false);
			}
			PWDebug.TraceOut();
		}

		public IAsyncResult BeginSetLanguage(int languageid, AsyncCallback callback, object state)
		{
			return AsyncResultFactory.StartAction(new ActionParameterResult1<int>(new AsyncResult<bool>(callback, state), "", languageid), new WaitCallback(this.ActionSetLanguage));
		}

		public bool EndSetLanguage(IAsyncResult asyncResult)
		{
			return AsyncResultFactory.EndActionBool(asyncResult);
		}

		IAsyncResult IQuaneVelAddinKernel.BeginStartApplication(QuaneVelEnumUserinterfaceType typ, string typinfo, AsyncCallback callback, object state)
		{
			return null;
		}

		string IQuaneVelAddinKernel.EndStartApplication(IAsyncResult asyncResult)
		{
			return "";
		}

		public IAsyncResult BeginTerminateApplication(string refid, AsyncCallback callback, object state)
		{
			return null;
		}

		public bool EndTerminateApplication(IAsyncResult asyncResult)
		{
			return false;
		}

		/// <summary>
		/// Releases what Initialise acquired. Removing the handler with a new delegate instance
		/// works because delegates with the same target and method compare equal. The inner catch
		/// keeps a failed unsubscription from stopping the fields below from being cleared.
		/// </summary>
		private void ActionUnload(object state)
		{
			PWDebug.TraceIn();
			bool result = false;

			// 20. 08. 08 : memory-management
			ActionParameter args = (ActionParameter)state;
			AsyncResult<bool> asyncres = (AsyncResult<bool>)args.AsyncResult;
			Exception failed = null;

			try
			{
				if (this.m_PWPOUiKernel != null)
				{
					try
					{
						this.m_PWPOUiKernel.WindowLoadEvent -= new EventHandler<QuaneVelEventWindowArgs>(UiKernel_WindowLoadEvent);
					}
					catch
					{
					}
				}

				// 20. 08. 08 : memory-management
				this.m_QuaneVel = null;
				this.m_MainLanguage = null;
				this.m_PWPOUiKernel = null;
				this.m_PWBO = null;

				result = true;
			}
			catch (Exception ex)
			{
				failed = ex;
			}

			if (failed != null)
			{
				asyncres.SetAsCompleted(failed, false);
			}
			else
			{
				asyncres.SetAsCompleted(result, false);
			}
			PWDebug.TraceOut();
		}

		public IAsyncResult BeginUnload(AsyncCallback callback, object state)
		{
			return AsyncResultFactory.StartAction(new ActionParameter(new AsyncResult<bool>(callback, state), ""), new WaitCallback(this.ActionUnload));
		}

		public bool EndUnload(IAsyncResult asyncResult)
		{
			return AsyncResultFactory.EndActionBool(asyncResult);
		}

		/// <summary>
		/// Maps the requested UI type to the name of the control that implements it. About and
		/// PROJECTVIEW are known, and every other type completes with null. Only Result1 of the
		/// parameters is examined.
		/// </summary>
		private void ActionGetUserInterfaceInfo(object state)
		{
			PWDebug.TraceIn();

			// 20. 08. 08 : memory-management
			ActionParameterResult2<QuaneVelEnumUserinterfaceType, string> args = (ActionParameterResult2< QuaneVelEnumUserinterfaceType, string>)state;
			AsyncResult<QuaneVelUserInterfaceInformation> asyncres = (AsyncResult<QuaneVelUserInterfaceInformation>)args.AsyncResult;
			Exception failed = null;

			QuaneVelUserInterfaceInformation uiinfo = null;
			try
			{
				if (args.Result1 == QuaneVelEnumUserinterfaceType.About)
				{
					uiinfo = new QuaneVelUserInterfaceInformation("ctrlAbout");
				}
				else if (args.Result1 == QuaneVelEnumUserinterfaceType.PROJECTVIEW)
				{
					uiinfo = new QuaneVelUserInterfaceInformation("ctrlProjectView");
				}
			}
			catch (Exception ex)
			{
				failed = ex;
			}

			if (failed != null)
			{
				asyncres.SetAsCompleted(failed, false);
			}
			else
			{
				asyncres.SetAsCompleted(uiinfo, false);
			}
			PWDebug.TraceOut();
		}

		IAsyncResult IQuaneVelControlInformation.BeginGetUserInterfaceInfo(QuaneVelEnumUserinterfaceType typ, string typinfo, AsyncCallback callback, object state)
		{
			return AsyncResultFactory.StartAction(new ActionParameterResult2<QuaneVelEnumUserinterfaceType, string>(new AsyncResult<QuaneVelUserInterfaceInformation>(callback, state), "", typ, typinfo), new WaitCallback(this.ActionGetUserInterfaceInfo));
		}

		QuaneVelUserInterfaceInformation IQuaneVelControlInformation.EndGetUserInterfaceInfo(IAsyncResult asyncResult)
		{
			return AsyncResultFactory.EndAction<QuaneVelUserInterfaceInformation>(asyncResult);
		}

		/// <summary>
		/// The field is read once into a local, so a concurrent detach through
		/// SetProfileInfoInterface cannot null it between the check and the call. With a control
		/// attached, the cache is refreshed from it. Without one, the last cached string is
		/// returned, which may be empty.
		/// </summary>
		private void ActionGetInformation(object state)
		{
			PWDebug.TraceIn();

			// 20. 08. 08 : memory-management
			ActionParameter args = (ActionParameter)state;
			AsyncResult<string> asyncres = (AsyncResult<string>)args.AsyncResult;
			Exception failed = null;

			string stream = "";
			try
			{
				// 20. 08. 08 : memory-management
				ctrlProjectView projectView = this.m_ProjectView;

				// 20. 08. 08 : memory-management
				if (projectView != null)
				{
					// The grid belongs to the GUI thread, which may be rebuilding it: it is read there.
					this.m_ProfileInfoDataStream = (string)projectView.Invoke(new Func<string>(projectView.GetProfileInformation));
				}

				stream = this.m_ProfileInfoDataStream;
			}
			catch (Exception ex)
			{
				failed = ex;
			}

			if (failed != null)
			{
				asyncres.SetAsCompleted(failed, false);
			}
			else
			{
				asyncres.SetAsCompleted(stream, false);
			}
			PWDebug.TraceOut();
		}

		public IAsyncResult BeginGetInformation(AsyncCallback callback, object state)
		{
			return AsyncResultFactory.StartAction(new ActionParameter(new AsyncResult<string>(callback, state), ""), new WaitCallback(this.ActionGetInformation));
		}

		public string EndGetInformation(IAsyncResult asyncResult)
		{
			return AsyncResultFactory.EndActionString(asyncResult);
		}

		/// <summary>
		/// Only replaces the cache and does not update an attached control, so the next
		/// GetInformation with a control attached overwrites this value.
		/// </summary>
		private void ActionSetInformation(object state)
		{
			PWDebug.TraceIn();
			bool result = false;

			// 20. 08. 08 : memory-management
			ActionParameterResult1<string> args = (ActionParameterResult1<string>)state;
			AsyncResult<bool> asyncres = (AsyncResult<bool>)args.AsyncResult;
			Exception failed = null;

			try
			{
				this.m_ProfileInfoDataStream = args.Result1;
				result = true;
			}
			catch (Exception ex)
			{
				failed = ex;
			}

			if (failed != null)
			{
				asyncres.SetAsCompleted(failed, false);
			}
			else
			{
				asyncres.SetAsCompleted(result, false);
			}
			PWDebug.TraceOut();
		}

		public IAsyncResult BeginSetInformation(string datastream, AsyncCallback callback, object state)
		{
			return AsyncResultFactory.StartAction(new ActionParameterResult1<string>(new AsyncResult<bool>(callback, state), "", datastream), new WaitCallback(this.ActionSetInformation));
		}

		public bool EndSetInformation(IAsyncResult asyncResult)
		{
			return AsyncResultFactory.EndActionBool(asyncResult);
		}

		/// <summary>
		/// Records the load event's InvokeId and retries the pending request, which completes the
		/// pairing handled in ReactivateProjectView.
		/// </summary>
		private void UiKernel_WindowLoadEvent(object sender, QuaneVelEventWindowArgs e)
		{
			this.m_OnShowProjNodeWndId = e.InvokeId;
			this.ReactivateProjectView(this.m_ShowProjNodeWndId);
		}

		/// <summary>
		/// Drops the previous project's profile string so it is not handed out for the new project
		/// while no control is attached.
		/// </summary>
		private void Action_NewProjectEvent(object sender, QuaneVelEventActionProjectArgs e)
		{
			this.m_ProfileInfoDataStream = "";
		}

    }
}
