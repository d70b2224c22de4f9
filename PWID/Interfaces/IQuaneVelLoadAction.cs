/*
 * Covers two jobs: registering and unregistering asynchronous action providers, and reading or
 * writing the persistent data string of any descriptor. Every operation is a Begin/End pair taking
 * an invokeid and has a companion event. The persistent data members match
 * IQuaneVelNodePersistentData signature for signature, although this interface does not derive
 * from it.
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
    public interface IQuaneVelLoadAction
    {
        event EventHandler<QuaneVelEventActionBaseArgs> AddActionProviderEvent;
        IAsyncResult BeginAddActionProvider(string invokeid, IQuaneVelAsyncActionProvider provider, AsyncCallback callback, object state);
        bool EndAddActionProvider(IAsyncResult asyncResult);
        event EventHandler<QuaneVelEventActionBaseArgs> RemoveActionProviderEvent;
        IAsyncResult BeginRemoveActionProvider(string invokeid, IQuaneVelAsyncActionProvider provider, AsyncCallback callback, object state);
        bool EndRemoveActionProvider(IAsyncResult asyncResult);
        /// <summary>
        /// Persistent data travels as a plain string: EndGetPersistentData returns it, and
        /// BeginSetPersistentData takes it as data.
        /// </summary>
        IAsyncResult BeginGetPersistentData(string invokeid, IQuaneVelDescriptor Descriptor, AsyncCallback callback, object state);
        string EndGetPersistentData(IAsyncResult asyncResult);
        event EventHandler<QuaneVelEventActionPersistentDataArgs> GetPersistentDataEvent;
        IAsyncResult BeginSetPersistentData(string invokeid, IQuaneVelDescriptor Descriptor, string data, AsyncCallback callback, object state);
        bool EndSetPersistentData(IAsyncResult asyncResult);
        event EventHandler<QuaneVelEventActionBaseArgs> SetPersistentDataEvent;
    }
}
