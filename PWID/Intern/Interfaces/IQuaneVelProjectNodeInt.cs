/*
 * Internal operations on one project node: checking and handling child adds and removes,
 * connecting and disconnecting, download and upload, persistent data, window controls, and
 * starting or terminating an application. Each operation is a Begin/End pair. Downloads and
 * uploads can also be cancelled by passing their IAsyncResult to CancelDownload or CancelUpload.
 * DeviceObject links the node to its internal device, and FunctionAvailable checks one
 * QuaneVelEnumNodeFunction.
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
    public interface IQuaneVelProjectNodeInt
    {
        /// <summary>
        /// The Valid calls return a bool answer; they are separate from OnAddChild and
        /// OnRemoveChild, whose End calls return nothing.
        /// </summary>
        IAsyncResult BeginAddChildValid(IQuaneVelCatalogueNode node, AsyncCallback callback, object state);
        bool EndAddChildValid(IAsyncResult asyncResult);
        bool CancelDownload(IAsyncResult asyncResult);
        bool CancelUpload(IAsyncResult asyncResult);
        IAsyncResult BeginConnect(bool verbose, AsyncCallback callback, object state);
        bool EndConnect(IAsyncResult asyncResult);
        IQuaneVelDeviceInt DeviceObject { get; }
        IAsyncResult BeginDisconnect(bool force, bool verbose, AsyncCallback callback, object state);
        bool EndDisconnect(IAsyncResult asyncResult);
        IAsyncResult BeginDownload(AsyncCallback callback, object state);
        bool EndDownload(IAsyncResult asyncResult);
        bool FunctionAvailable(QuaneVelEnumNodeFunction typ);
        IAsyncResult BeginGetPersistentData(bool resetchangedflag, AsyncCallback callback, object state);
        IQuaneVelPersistentDataItem EndGetPersistentData(IAsyncResult asyncResult);
        IAsyncResult BeginGetWindowControl(QuaneVelEnumUserinterfaceType uityp, string typinfo, AsyncCallback callback, object state);
        IQuaneVelControl EndGetWindowControl(IAsyncResult asyncResult);
        IAsyncResult BeginOnAddChild(IQuaneVelProjectNode node, AsyncCallback callback, object state);
        void EndOnAddChild(IAsyncResult asyncResult);
        IAsyncResult BeginOnRemoveChild(IQuaneVelProjectNode node, AsyncCallback callback, object state);
        void EndOnRemoveChild(IAsyncResult asyncResult);
        IAsyncResult BeginRemoveChildValid(IQuaneVelProjectNode node, AsyncCallback callback, object state);
        bool EndRemoveChildValid(IAsyncResult asyncResult);
        /// <summary>
        /// EndStartApplication returns a string, and BeginTerminateApplication takes a string
        /// refid.
        /// </summary>
        IAsyncResult BeginStartApplication(QuaneVelEnumUserinterfaceType typ, string typinfo, AsyncCallback callback, object state);
        string EndStartApplication(IAsyncResult asyncResult);
        IAsyncResult BeginTerminateApplication(string refid, AsyncCallback callback, object state);
        bool EndTerminateApplication(IAsyncResult asyncResult);
        IAsyncResult BeginUpload(AsyncCallback callback, object state);
        bool EndUpload(IAsyncResult asyncResult);
    }
}
