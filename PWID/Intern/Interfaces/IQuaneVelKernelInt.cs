/*
 * Internal kernel calls: saving the device catalogue, building a plant node under a parent from
 * persistent data, switching language and terminating, each as a Begin/End pair. It also exposes
 * the language id, the internal user authentication and the internal device objects.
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

namespace PWID.Intern.Interfaces
{
    public interface IQuaneVelKernelInt
    {
        IAsyncResult BeginSaveDeviceCatalogue(AsyncCallback callback, object state);
        bool EndSaveDeviceCatalogue(IAsyncResult asyncResult);
        IAsyncResult BeginCreatePlantNodeFromBlob(IQuaneVelPlantNode parent, IQuaneVelPersistentDataItem data, AsyncCallback callback, object state);
        IQuaneVelPlantNode EndCreatePlantNodeFromBlob(IAsyncResult asyncResult);
        IAsyncResult BeginSetLanguage(int languageid, AsyncCallback callback, object state);
        bool EndSetLanguage(IAsyncResult asyncResult);
        IAsyncResult BeginTerminate(AsyncCallback callback, object state);
        void EndTerminate(IAsyncResult asyncResult);
        /// <summary>
        /// Typed as IQuaneVelDeviceInt, so callers reach the internal device contract without a
        /// cast.
        /// </summary>
        ReadOnlyCollection<IQuaneVelDeviceInt> DeviceObjectCollection { get; }
        int Language { get; }
        IQuaneVelUserAuthenticationInt UserAuthentication { get; }
    }
}
