/*
 * Implements an add-in that a host kernel drives through Begin/End method pairs; each Begin packs
 * its arguments into an action parameter with a fresh AsyncResult and hands a private Action
 * method to AsyncResultFactory, and each End unwraps the result. Initialise must run first,
 * because it caches the UI kernel, business kernel, project, error handler and language object
 * that the other actions use. GetMenu decides whether a single dialog menu entry is offered and
 * remembers the root node it was built for. StartApplication then builds a Manager over that node
 * and shows MainForm modally, and Unload drops the cached system, language and kernel references.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Text;
using System.Windows.Forms;
using Microsoft.Win32;
using PWID;
using PWID.Classes;
using PWID.Interfaces;
using PWID.Enumerations;
using PWUtil5;
using PWUpDownload.GUI;

namespace PWUpDownload
{
    /// <summary>
    /// Each Action method catches exceptions raised inside its try block and completes its
    /// AsyncResult with either that exception or the result, so failures travel to the End call
    /// instead of escaping the action.
    /// </summary>
    public class AddinBase : clsPWBase,
        IQuaneVelAddinKernel,
        IQuaneVelDescriptor,
        IQuaneVelControlInformation
    {
        /// <summary>
        /// Fallback caption and the value returned by Name; unlike m_MenuCaption it is never
        /// localised.
        /// </summary>
        private const String CDEFMENUCAPTION = "Up-/Download-Manager";
        /// <summary>
        /// Tag handed over with the OpenDialog menu item built in ActionGetMenu.
        /// </summary>
        private const String CUIPWUPDOWNLOADPLUGINLOAD = "###PWUPDOWNLOADPLUGINLOAD###";
        /// <summary>
        /// Replaced in ActionSetLanguage by the localised caption, with the default passed as
        /// fallback to GetString.
        /// </summary>
        private string m_MenuCaption = CDEFMENUCAPTION;

        /// <summary>
        /// Set only while the dialog opened by ActionStartApplication is showing, and reset to null
        /// once it closes normally.
        /// </summary>
        public PWUpDownload.BusinessObjects.Manager Manager
        {
            get { return mManager; }
        }

        internal IQuaneVelKernel PWBO
        {
            get { return m_PWBO; }
        }
        /// <summary>
        /// Null until ActionInitialise has run, and null again after ActionUnload.
        /// </summary>
        public PWUtil5.clsLanguage MainLanguage
        {
            get { return m_MainLanguage; }
        }
        public string Name
        {
            get { return CDEFMENUCAPTION; }
        }
        private PWID.Interfaces.IQuaneVelSystemInformation m_QuaneVel = null;
        private clsLanguage m_MainLanguage = null;
        private PWID.Interfaces.IQuaneVelProject mPWProject;
        private PWID.Interfaces.IQuaneVelUIKernel m_PWPOUiKernel = null;

        private PWUpDownload.BusinessObjects.Manager mManager;
        private IQuaneVelKernel m_PWBO = null;
        private IQuaneVelErrorHandler mPWErrorHandler = null;


        #region  -------------------------------- IPA TwareDescriptor -------------------------------

        /// <summary>
        /// Fixed identity string; the same value names this add-in's subkey when GetErrorBehaviour
        /// reads the registry.
        /// </summary>
        protected override string IQuaneVelDescriptor_id
        {
            get
            {
                return "{A42BF6D6-B81F-4afc-AA1E-E57B848CBC79}";
            }
        }
        protected override PWID.Enumerations.QuaneVelEnumObjectTyp IQuaneVelDescriptor_ObjectTyp
        {
            get { return PWID.Enumerations.QuaneVelEnumObjectTyp.PLGAddIn; }
        }

        protected override string IQuaneVelInfomation_Name
        {
            get { return Name; }
        }

        protected override string IQuaneVelInfomation_Description
        {
            get { return "QuaneVel " + Name; }
        }
        #endregion -------------------------------- IPA TwareDescriptor -------------------------------

        #region  -------------------------------- IPA TwareKernel -----------------------------------

        public PWID.Enumerations.QuaneVelEnumAddinTyp AddinTyp
        {
            get { return PWID.Enumerations.QuaneVelEnumAddinTyp.NoGUI; }
        }
        public event EventHandler<PWID.EventArgs.QuaneVelEventMenuChangedArgs> MenuChangedEvent;

        /// <summary>
        /// Root node from the last ActionGetMenu call that produced a menu item;
        /// ActionStartApplication gives it to the Manager. It is left unchanged when no item is
        /// built.
        /// </summary>
        private IQuaneVelProjectNode mRootNode = null;


        /// <summary>
        /// The state is the ActionParameterResult2 made in BeginGetMenu, carrying the menu type as
        /// Result1 and the clicked node as Result2.
        /// </summary>
        private void ActionGetMenu(object state)
        {
            PWDebug.TraceIn();
            List<PWID.Classes.QuaneVelMenuItem> items = null;
            ActionParameterResult2<PWID.Enumerations.QuaneVelEnumMenuTyp, PWID.Interfaces.IQuaneVelProjectNode> ap =
                (ActionParameterResult2<PWID.Enumerations.QuaneVelEnumMenuTyp, IQuaneVelProjectNode>)state;
            AsyncResult<ReadOnlyCollection<PWID.Classes.QuaneVelMenuItem>> ar = (AsyncResult<ReadOnlyCollection<PWID.Classes.QuaneVelMenuItem>>)ap.AsyncResult;

            Exception exEnd = null;
            try
            {
                PWID.Interfaces.IQuaneVelProjectNode rootNode = ap.Result2;

                // Only project-level navigation tree menus of a project with at least one entry in
                // its collection get an item; every other case leaves items null.
                if (ap.Result1 == PWID.Enumerations.QuaneVelEnumMenuTyp.ProjectNavigationTreeProject
                        && mPWProject.Collection.Count > 0)
                {
                    // A null root node always gets an enabled item, while a real one qualifies
                    // only if its catalogue object lists at least one supported protocol.
                    if (rootNode == null ||
                           (rootNode.CatalogueObject.SupportedProtocols != null && rootNode.CatalogueObject.SupportedProtocols.Count != 0))
                    {
                        bool enable = (rootNode == null);
                        // Enable when any direct child is a device agent or a non-empty device
                        // collection. For children [empty DeviceCollection, DeviceAgent], the loop
                        // stops at index 1 with enable true. With only [empty DeviceCollection],
                        // the item is still added but disabled.
                        if (rootNode != null &&
                             rootNode.Children != null)
                        {
                            for (int i = 0; i < rootNode.Children.Count; i++)
                            {
                                PWID.Interfaces.IQuaneVelProjectNode projectNode = rootNode.Children[i];
                                if (projectNode.NodeTyp == PWID.Enumerations.QuaneVelEnumProjectNodeTyp.DeviceAgent)
                                {
                                    enable = true;
                                    break;
                                }
                                else if (projectNode.NodeTyp == PWID.Enumerations.QuaneVelEnumProjectNodeTyp.DeviceCollection &&
                                     projectNode.Children != null && projectNode.Children.Count > 0)
                                {
                                    enable = true;
                                    break;
                                }
                            }
                        }
                        items = new List<PWID.Classes.QuaneVelMenuItem>();
                        // Single item built from the current caption, the computed enable flag,
                        // the OpenDialog interface type and the plugin-load tag.
                        items.Add(new PWID.Classes.QuaneVelMenuItem(false, m_MenuCaption, false, enable, null, null, PWID.Enumerations.QuaneVelEnumUserinterfaceType.OpenDialog, CUIPWUPDOWNLOADPLUGINLOAD));
                        // Stored only here, so StartApplication works on the node belonging to the
                        // last menu that was built.
                        mRootNode = rootNode;
                    }
                }
            }
            catch (Exception ex)
            {
                exEnd = ex;
            }

            // Three outcomes: the caught exception, a null collection meaning no menu entry, or a
            // read-only list holding the single item.
            if (exEnd != null)
                ar.SetAsCompleted(exEnd, false);
            else if (items == null)
                ar.SetAsCompleted(null, false);
            else
                ar.SetAsCompleted(items.AsReadOnly(), false);

            PWDebug.TraceOut();
        }


        public IAsyncResult BeginGetMenu(PWID.Enumerations.QuaneVelEnumMenuTyp typ, PWID.Interfaces.IQuaneVelProjectNode node, AsyncCallback callback, object state)
        {
            return AsyncResultFactory.StartAction(
                  new ActionParameterResult2<PWID.Enumerations.QuaneVelEnumMenuTyp, PWID.Interfaces.IQuaneVelProjectNode>
                      (new AsyncResult<ReadOnlyCollection<PWID.Classes.QuaneVelMenuItem>>(callback, state), "", typ, node)
                , ActionGetMenu);
        }

        public ReadOnlyCollection<PWID.Classes.QuaneVelMenuItem> EndGetMenu(IAsyncResult asyncResult)
        {
            return AsyncResultFactory.EndAction<ReadOnlyCollection<PWID.Classes.QuaneVelMenuItem>>(asyncResult);

        }


        /// <summary>
        /// Caches the host objects that GetMenu, SetLanguage and StartApplication depend on, so
        /// BeginInitialise must complete before them.
        /// </summary>
        private void ActionInitialise(object state)
        {
            PWDebug.TraceIn();
            bool result = false;
            ActionParameterResult1<PWID.Interfaces.IQuaneVelUIKernel> ap = (ActionParameterResult1<PWID.Interfaces.IQuaneVelUIKernel>)state;
            AsyncResult<Boolean> ar = (AsyncResult<Boolean>)ap.AsyncResult;

            Exception ex = null;
            try
            {
                m_PWPOUiKernel = ap.Result1; //PWID.Interfaces.IQuaneVelUIKernel
                m_PWBO = m_PWPOUiKernel.QuaneVelKernel;
                mPWProject = m_PWBO.Project;
                mPWErrorHandler = m_PWBO.ErrorHandler;
                m_QuaneVel = m_PWPOUiKernel.SystemInformation;
                // Language object created with English, LCID 1033, as its default;
                // ActionSetLanguage later switches its LCID.
                m_MainLanguage = new clsLanguage(m_QuaneVel, "PWUPDOWNLOADADDINLNG", "PWHLPENG.CHM", "ENG", "English", 1033);

                // Copies the language object and error handler into the static GlobalVariables
                // holder, making them reachable without this instance.
                GlobalVariables.MainLanguage = m_MainLanguage;
                GlobalVariables.PWErrorHandler = mPWErrorHandler;
                // Sets GlobalVariables.ErrorBehaviour; it catches its own exceptions, so it cannot
                // make initialisation fail.
                GetErrorBehaviour();

                result = true;
            }
            catch (Exception aex)
            {
                ex = aex;
            }

            if (ex != null)
                ar.SetAsCompleted(ex, false);
            else
                ar.SetAsCompleted(result, false);

            PWDebug.TraceOut();
        }


        public IAsyncResult BeginInitialise(PWID.Interfaces.IQuaneVelUIKernel kernel, AsyncCallback callback, object state)
        {
            return AsyncResultFactory.StartAction(
                   new ActionParameterResult1<PWID.Interfaces.IQuaneVelUIKernel>
                       (new AsyncResult<Boolean>(callback, state), "", kernel)
                 , ActionInitialise);
        }

        public Boolean EndInitialise(IAsyncResult asyncResult)
        {
            return AsyncResultFactory.EndActionBool(asyncResult);
        }

        /// <summary>
        /// Current LCID, or 0 before initialisation and after unload.
        /// </summary>
        public Int32 Language
        {
            get
            {
                Int32 result = 0;
                if (m_MainLanguage != null)
                {
                    result = m_MainLanguage.SelectedLCID;
                }
                return result;
            }
        }

        /// <summary>
        /// Relies on m_MainLanguage from ActionInitialise; before that, the call fails and the
        /// exception is returned through the AsyncResult.
        /// </summary>
        private void ActionSetLanguage(object state)
        {
            PWDebug.TraceIn();
            bool result = false;
            ActionParameterResult1<int> ap = (ActionParameterResult1<int>)state;
            AsyncResult<Boolean> ar = (AsyncResult<Boolean>)ap.AsyncResult;

            Exception ex = null;
            try
            {
                m_MainLanguage.SetLanguageLcid(ap.Result1, true);
                // The caption is re-read after switching, so menus built later use the new
                // language, while items already returned keep their old text.
                m_MenuCaption = m_MainLanguage.GetString("NodeFunction", "MenuCaption", CDEFMENUCAPTION);
                result = true;
            }
            catch (Exception aex)
            {
                ex = aex;
            }

            if (ex != null)
                ar.SetAsCompleted(ex, false);
            else
                ar.SetAsCompleted(result, false);

            PWDebug.TraceOut();
        }


        public IAsyncResult BeginSetLanguage(Int32 languageid, AsyncCallback callback, object state)
        {
            return AsyncResultFactory.StartAction(
                new ActionParameterResult1<int>(new AsyncResult<Boolean>(callback, state), "", languageid)
                , ActionSetLanguage);
        }

        public Boolean EndSetLanguage(IAsyncResult asyncResult)
        {
            return AsyncResultFactory.EndActionBool(asyncResult);
        }

        /// <summary>
        /// Runs the main dialog for the node stored by ActionGetMenu and completes only after the
        /// dialog closes.
        /// </summary>
        private void ActionStartApplication(object state)
        {
            PWDebug.TraceIn();
            ActionParameterResult2<PWID.Enumerations.QuaneVelEnumUserinterfaceType, string> ap = (ActionParameterResult2<PWID.Enumerations.QuaneVelEnumUserinterfaceType, string>)state;
            AsyncResult<string> ar = (AsyncResult<string>)ap.AsyncResult;

            Exception exEnd = null;
            String uiRefId = "";
            try
            {
                // The manager lives only as long as the dialog: both are disposed when ShowDialog
                // returns.
                using (PWUpDownload.BusinessObjects.Manager manager = new PWUpDownload.BusinessObjects.Manager(m_PWPOUiKernel, mPWProject, mRootNode))
                {
                    // Makes the manager available through the Manager property while MainForm is
                    // open.
                    mManager = manager;
                    using (MainForm mainForm = new MainForm(manager, this))
                    {
                        mainForm.ShowDialog();
                    }
                }
                mManager = null;
            }
            catch (Exception ex)
            {
                exEnd = ex;
            }

            // On success the result is always the empty uiRefId.
            if (exEnd != null)
                ar.SetAsCompleted(exEnd, false);
            else
                ar.SetAsCompleted(uiRefId, false);

            PWDebug.TraceOut();
        }


        /// <summary>
        /// This is the only Begin method that passes the UI kernel's GUIThreadInvoker to
        /// StartAction, and its action creates and shows a WinForms form. It requires
        /// m_PWPOUiKernel, so initialisation must have completed.
        /// </summary>
        IAsyncResult IQuaneVelAddinKernel.BeginStartApplication(PWID.Enumerations.QuaneVelEnumUserinterfaceType typ, string typinfo, AsyncCallback callback, object state)
        {
            return AsyncResultFactory.StartAction(
                   new ActionParameterResult2<PWID.Enumerations.QuaneVelEnumUserinterfaceType, string>
                        (new AsyncResult<string>(callback, state), "", typ, typinfo),
                 ActionStartApplication, m_PWPOUiKernel.GUIThreadInvoker);
        }

        string IQuaneVelAddinKernel.EndStartApplication(IAsyncResult asyncResult)
        {
            return AsyncResultFactory.EndAction<string>(asyncResult);
        }

        public IAsyncResult BeginTerminateApplication(string refid, AsyncCallback callback, object state)
        {
            return null;
        }

        public Boolean EndTerminateApplication(IAsyncResult asyncResult)
        {
            return false;
        }


        /// <summary>
        /// Releases the system, language and kernel references cached by ActionInitialise;
        /// afterwards Language returns 0.
        /// </summary>
        private void ActionUnload(object state)
        {
            PWDebug.TraceIn();
            bool result = false;
            ActionParameter ap = (ActionParameter)state;
            AsyncResult<bool> ar = (AsyncResult<bool>)ap.AsyncResult;

            Exception ex = null;
            try
            {
                m_QuaneVel = null;
                m_MainLanguage = null;
                m_PWPOUiKernel = null;
                m_PWBO = null;

                result = true;
            }
            catch (Exception aex)
            {
                ex = aex;
            }

            if (ex != null)
                ar.SetAsCompleted(ex, false);
            else
                ar.SetAsCompleted(result, false);

            PWDebug.TraceOut();
        }


        public IAsyncResult BeginUnload(AsyncCallback callback, object state)
        {
            return AsyncResultFactory.StartAction(
                         new PWUtil5.ActionParameter(new AsyncResult<bool>(callback, state), "")
                       , ActionUnload);
        }

        public Boolean EndUnload(IAsyncResult asyncResult)
        {
            return AsyncResultFactory.EndActionBool(asyncResult);
        }

        #endregion -------------------------------- IPA TwareKernel -----------------------------------

        #region  -------------------------------- IPA TwareUIRepository -----------------------------

        /// <summary>
        /// Answers only the About type, with the full type name of ctrlAbout; every other type
        /// completes with a null result.
        /// </summary>
        private void ActionGetUserInterfaceInfo(object state)
        {
            PWDebug.TraceIn();
            ActionParameterResult2<PWID.Enumerations.QuaneVelEnumUserinterfaceType, string> ap = (ActionParameterResult2<PWID.Enumerations.QuaneVelEnumUserinterfaceType, string>)state;
            AsyncResult<PWID.Classes.QuaneVelUserInterfaceInformation> ar = (AsyncResult<PWID.Classes.QuaneVelUserInterfaceInformation>)ap.AsyncResult;

            Exception ex = null;
            PWID.Classes.QuaneVelUserInterfaceInformation result = null;
            try
            {
                PWID.Enumerations.QuaneVelEnumUserinterfaceType typ = ap.Result1;
                if (typ == PWID.Enumerations.QuaneVelEnumUserinterfaceType.About)
                {
                    result = new QuaneVelUserInterfaceInformation(typeof(GUI.ctrlAbout).FullName);
                }
            }
            catch (Exception aex)
            {
                ex = aex;
            }

            if (ex != null)
                ar.SetAsCompleted(ex, false);
            else
                ar.SetAsCompleted(result, false);

            PWDebug.TraceOut();
        }

        IAsyncResult IQuaneVelControlInformation.BeginGetUserInterfaceInfo(PWID.Enumerations.QuaneVelEnumUserinterfaceType typ, string typinfo, AsyncCallback callback, object state)
        {
            return AsyncResultFactory.StartAction(
                     new ActionParameterResult2<PWID.Enumerations.QuaneVelEnumUserinterfaceType, string>
                          (new AsyncResult<PWID.Classes.QuaneVelUserInterfaceInformation>(callback, state), "", typ, typinfo)
                    , ActionGetUserInterfaceInfo);
        }

        QuaneVelUserInterfaceInformation IQuaneVelControlInformation.EndGetUserInterfaceInfo(IAsyncResult asyncResult)
        {
            return AsyncResultFactory.EndAction<PWID.Classes.QuaneVelUserInterfaceInformation>(asyncResult);
        }


        #endregion -------------------------------- IPA TwareUIRepository -----------------------------

        /// <summary>
        /// Reads the ErrorBehaviour value for this add-in from the local machine registry and
        /// stores the result in GlobalVariables.ErrorBehaviour.
        /// </summary>
        private void GetErrorBehaviour()
        {
            // Default in case something goes wrong: ERRORBEHAVIOUR.ABORT
            try
            {
                RegistryKey adminkey = Registry.LocalMachine.OpenSubKey(@"Software\QuaneVel\QuaneVel 4.0\");
                // Looks up the value under the PWADDIN section keyed by the add-in's own id,
                // passing CONTINUE as the default argument.
                string strErrorBeh = clsRegistry.GetRegValue(adminkey, "PWADDIN", "{A42BF6D6-B81F-4afc-AA1E-E57B848CBC79}", "ErrorBehaviour", "CONTINUE").ToString();

                if (String.IsNullOrEmpty(strErrorBeh) == false)
                {
                    // The comparison is exact and case-sensitive: only CONTINUE selects
                    // continuing, so "continue" or "ABORT" both give ABORT.
                    switch (strErrorBeh)
                    {
                        case "CONTINUE":
                            {
                                GlobalVariables.ErrorBehaviour = PWUpDownload.BusinessObjects.ErrorBehaviourEnum.CONTINUE;
                                break;
                            }
                        default: // Should be ABORT, but in case of any other value, it should be aborted
                            {
                                GlobalVariables.ErrorBehaviour = PWUpDownload.BusinessObjects.ErrorBehaviourEnum.ABORT;
                                break;
                            }
                    }
                }
                else
                {
                    // Null or empty text also counts as ABORT.
                    GlobalVariables.ErrorBehaviour = PWUpDownload.BusinessObjects.ErrorBehaviourEnum.ABORT;
                }
            }
            catch (Exception)
            {
                // Program should continue since this is just a behaviour not an error.
                GlobalVariables.ErrorBehaviour = PWUpDownload.BusinessObjects.ErrorBehaviourEnum.ABORT;
            }
        }
    }
}
