/*
 * Reads and writes a descriptor's persistent data as a string through Begin/End pairs with
 * invokeids and companion events. IQuaneVelProjectNode derives from it, so each project node
 * exposes these members, and the Descriptor argument names whose data is meant.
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
    public interface IQuaneVelNodePersistentData
    {
        IAsyncResult BeginGetPersistentData(string invokeid, IQuaneVelDescriptor Descriptor, AsyncCallback callback, object state);
        string EndGetPersistentData(IAsyncResult asyncResult);
        event EventHandler<QuaneVelEventActionPersistentDataArgs> GetPersistentDataEvent;
        IAsyncResult BeginSetPersistentData(string invokeid, IQuaneVelDescriptor Descriptor, string data, AsyncCallback callback, object state);
        bool EndSetPersistentData(IAsyncResult asyncResult);
        event EventHandler<QuaneVelEventActionBaseArgs> SetPersistentDataEvent;
    }
}
