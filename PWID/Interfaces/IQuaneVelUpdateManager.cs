/*
 * Update handling over a collection of IQuaneVelUpdateInfo entries. It offers lookup, a refresh,
 * and per-package start or resume, pause, discard and install. Each of these is a Begin/End pair
 * whose End returns a bool, except EndInstall, which returns nothing. LastUpdate is nullable, so
 * it can report that no update time is known.
 */
using System;
using System.Collections.ObjectModel;
using System.Drawing;
using System.Threading;
using PWID;
using PWID.Classes;
using PWID.Enumerations;
using PWID.EventArgs;
using PWID.Exceptions;
using PWID.Interfaces;
using PWID.Intern.Enumerations;
using PWID.Intern.Interfaces;

namespace PWID.Interfaces
{
    public interface IQuaneVelUpdateManager
    {
        /// <summary>
        /// There are two GetUpdateInfo overloads: this one is keyed by a source descriptor, the
        /// other by info type plus string id.
        /// </summary>
        IQuaneVelUpdateInfo GetUpdateInfo(IQuaneVelDescriptor sourceobject);
        ReadOnlyCollection<IQuaneVelUpdateInfo> Collection { get; }
        IQuaneVelUpdateInfo GetUpdateInfo(QuaneVelEnumUpdateInfoType infotype, string id);
        IAsyncResult BeginDiscardPackageDownload(IQuaneVelUpdateInfo package, AsyncCallback callback, object state);
        bool EndDiscardPackageDownload(IAsyncResult asyncResult);
        DateTime? LastUpdate { get; }
        IAsyncResult BeginPauseDownload(IQuaneVelUpdateInfo package, AsyncCallback callback, object state);
        bool EndPauseDownload(IAsyncResult asyncResult);
        IAsyncResult BeginRefresh(AsyncCallback callback, object state);
        bool EndRefresh(IAsyncResult asyncResult);
        IAsyncResult BeginStartResumeDownload(IQuaneVelUpdateInfo package, AsyncCallback callback, object state);
        bool EndStartResumeDownload(IAsyncResult asyncResult);
        IAsyncResult BeginInstall(IQuaneVelUpdateInfo package, AsyncCallback callback, object state);
        void EndInstall(IAsyncResult asyncResult);
    }
}
