using System;
using System.IO;
using System.Threading;
using System.Collections.Generic;

using PWUtil5;
using PWUpdateManager.Classes;
using PWUpdateManager.Classes.Data;
using PWUpdateManager.Classes.Data.DataFile;
using PWBO.UpdateManager.Classes;
using PWID.Exceptions;
using PWID.Enumerations;
using PWID.Interfaces;


namespace PWBO.UpdateManager
{
    /// <summary>
    /// Implements the kernel's update manager. The update list is filled by a background read
    /// started in the constructor, so it may be empty until that read finishes.
    /// </summary>
    public class clsPWUpdateManager : clsPWBase, IQuaneVelUpdateManager
    {
        /// <summary>
        /// Milliseconds ActionInstall waits for the install lock before reporting that another
        /// action is running.
        /// </summary>
        private const int CLOCKTIMEOUT = 1000;


        private IQuaneVelKernel m_PWBO;
        private object m_LockObject = new Object();
        /// <summary>
        /// Serialises install actions. Only one install runs at a time, and a second request fails
        /// instead of queuing.
        /// </summary>
        private object m_ActionLockObject = new Object();
        /// <summary>
        /// Names the action holding m_ActionLockObject so the "already running" error can say what
        /// is active. It is written only while that lock is held.
        /// </summary>
        private string m_LockedAction = "";

        private List<Classes.clsUpdateInfoItem> m_UpdateInfoList = new List<Classes.clsUpdateInfoItem>();

        private string m_DataPath = "";
        private string m_LocalCachePath = "";


        public clsPWUpdateManager(IQuaneVelKernel pwbo)
        {
            m_PWBO = pwbo;

            // Update descriptions are read from an "UpdateManager" folder under the common
            // application settings path. Package files are cached in its "Files" subfolder.
            m_DataPath = Path.Combine(m_PWBO.UserInterface.SystemInformation.CommonAppSettingsPath, "UpdateManager");
            m_LocalCachePath = Path.Combine(m_DataPath, "Files");


            // Reads the descriptions on a worker thread so construction does not wait on disk
            // access.
            AsyncResultFactory.StartAction(ActionReadAvailableUpdates);
        }


        /// <summary>
        /// Clean up routine of Update Manager
        /// </summary>
        protected override bool Dispose(bool disposing)
        {
            m_PWBO = null;

            return base.Dispose(disposing);
        }


        /// <summary>
        /// Replaces the update list with every valid *.pwupd description found in m_DataPath. If
        /// the folder is missing, the list is left unchanged. Descriptions whose Valid flag is
        /// false are dropped without an error.
        /// </summary>
        private void ActionReadAvailableUpdates(object state)
        {
            PWDebug.TraceIn();


            if (Directory.Exists(m_DataPath))
            {
                string[] files = Directory.GetFiles(m_DataPath, "*.pwupd");

                List<clsDataFileUpdateLocalDescription> li = new List<clsDataFileUpdateLocalDescription>();
                if (files != null && files.Length > 0)
                {
                    foreach (string s in files)
                    {
                        clsDataFileUpdateLocalDescription fi = new clsDataFileUpdateLocalDescription();
                        fi.LoadData(s);

                        if (fi.Valid)
                            li.Add(fi);
                    }
                }


                // The files are parsed before the lock is taken, so the list is locked only for
                // the swap. Readers never see a half-filled list from this method.
                lock (m_LockObject)
                {
                    m_UpdateInfoList.Clear();

                    foreach (var i in li)
                        m_UpdateInfoList.Add(new Classes.clsUpdateInfoItem(i));
                }
            }

            PWDebug.TraceOut();
        }


        #region IQuaneVelUpdateManager Members

        /// <summary>
        /// For a catalogue node, the lookup uses its DTMId rather than the descriptor Id.
        /// </summary>
        IQuaneVelUpdateInfo IQuaneVelUpdateManager.GetUpdateInfo(IQuaneVelDescriptor sourceobject)
        {
            string searchid = sourceobject.Id;
            QuaneVelEnumUpdateInfoType searchtype = QuaneVelEnumUpdateInfoType.None;

            if (sourceobject is IQuaneVelCatalogueNode)
            {
                IQuaneVelCatalogueNode cnode = sourceobject as IQuaneVelCatalogueNode;

                searchid = cnode.DTMId;
            }

            return GetUpdateInfo(searchtype, searchid);
        }

        /// <summary>
        /// Returns the first entry whose type and TypeId both match exactly, or null if none does.
        /// </summary>
        public IQuaneVelUpdateInfo GetUpdateInfo(QuaneVelEnumUpdateInfoType infotype, string id)
        {
            IQuaneVelUpdateInfo retval = null;

            foreach (clsUpdateInfoItem t in m_UpdateInfoList)
            {
                if (t.UpdateInfoType == infotype && id == t.TypeId)
                {
                    retval = t;
                    break;
                }
            }

            return retval;
        }


        /// <summary>
        /// Read only collection of available packages
        /// </summary>
        System.Collections.ObjectModel.ReadOnlyCollection<IQuaneVelUpdateInfo> IQuaneVelUpdateManager.Collection
        {
            get
            {
                var l = new List<IQuaneVelUpdateInfo>();

                // The list is copied to an array first, so callers get a snapshot that later
                // reloads do not change.
                foreach (var i in m_UpdateInfoList.ToArray())
                    l.Add(i);


                return new System.Collections.ObjectModel.ReadOnlyCollection<IQuaneVelUpdateInfo>(l); 
            }
        }



        public IAsyncResult BeginDiscardPackageDownload(IQuaneVelUpdateInfo package, AsyncCallback callback, object state)
        {
            throw new NotSupportedException();
        }

        public bool EndDiscardPackageDownload(IAsyncResult asyncResult)
        {
            throw new NotSupportedException();
        }


        public DateTime? LastUpdate
        {
            get { return (DateTime.Now.AddDays(-1)); }
        }

        public IAsyncResult BeginPauseDownload(IQuaneVelUpdateInfo package, AsyncCallback callback, object state)
        {
            throw new NotSupportedException();
        }

        public bool EndPauseDownload(IAsyncResult asyncResult)
        {
            throw new NotSupportedException();
        }

        public IAsyncResult BeginRefresh(AsyncCallback callback, object state)
        {
            throw new NotSupportedException();
        }

        public bool EndRefresh(IAsyncResult asyncResult)
        {
            throw new NotSupportedException();
        }

        public IAsyncResult BeginStartResumeDownload(IQuaneVelUpdateInfo package, AsyncCallback callback, object state)
        {
            throw new NotSupportedException();
        }

        public bool EndStartResumeDownload(IAsyncResult asyncResult)
        {
            throw new NotSupportedException();
        }

        #endregion


        /// <summary>
        /// Runs on a worker thread. It always completes the async result, passing either the
        /// failure or null, so EndInstall never waits forever.
        /// </summary>
        private void ActionInstall(object state)
        {
            PWDebug.TraceIn();


            ActionParameterResult1<IQuaneVelUpdateInfo> ap = (ActionParameterResult1<IQuaneVelUpdateInfo>)state;
            AsyncResultNoResult ar = (AsyncResultNoResult)ap.AsyncResult;


            Exception e = null;
            // Only the manager's own clsUpdateInfoItem can be installed. Any other
            // IQuaneVelUpdateInfo, or null, fails with QuaneVelException.
            Classes.clsUpdateInfoItem package = ap.Result1 as clsUpdateInfoItem;


            if (package == null)
            {
                e = new QuaneVelException("Invalid QuaneVelUpdateInfo object");
            }
            else
            {
                // Waits up to CLOCKTIMEOUT for the lock. If another install still holds it, the
                // request fails with QuaneVelExceptionFunctionAlreadyRunning.
                if (Monitor.TryEnter(m_ActionLockObject, CLOCKTIMEOUT))
                {
                    m_LockedAction = "Install <" + package.Name + ">";


                    try
                    {
                        // Installer errors are caught and handed to the caller through the async
                        // result. Because of that, the lock release below is always reached.
                        using (clsInstaller installer = new clsInstaller(package, m_LocalCachePath))
                            installer.Start();
                    }
                    catch (Exception ex)
                    {
                        e = ex;
                    }


                    Monitor.Exit(m_ActionLockObject);
                }
                else
                {
                    e = new QuaneVelExceptionFunctionAlreadyRunning("Function <" + m_LockedAction + "> currently active.");
                }
            }



            if (e != null)
                ar.SetAsCompleted(e, false);
            else
                ar.SetAsCompleted(null, false);


            PWDebug.TraceOut();
        }

        /// <summary>
        /// Starts the install in the background and returns at once. Errors are delivered through
        /// the callback or EndInstall.
        /// </summary>
        public IAsyncResult BeginInstall(IQuaneVelUpdateInfo package, AsyncCallback callback, object state)
        {
            return AsyncResultFactory.StartAction(new ActionParameterResult1<IQuaneVelUpdateInfo>(new AsyncResultNoResult(callback, state), "", package), ActionInstall);
        }

        public void EndInstall(IAsyncResult asyncResult)
        {
            AsyncResultFactory.EndAction(asyncResult);
        }
    }
}
