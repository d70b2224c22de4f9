/*
 * Persistence contract. Descriptors are registered as persistent objects, optionally under a
 * parent descriptor, and removed again through Begin/End pairs. BeforeSaveEvent carries plain base
 * arguments, while AfterSaveEvent and UpdatedEvent carry project arguments.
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
    public interface IQuaneVelDatabase
    {
        event EventHandler<QuaneVelEventActionProjectArgs> AfterSaveEvent;
        event EventHandler<QuaneVelEventBaseArgs> BeforeSaveEvent;
        event EventHandler<QuaneVelEventActionProjectArgs> UpdatedEvent;
        IAsyncResult BeginAddPersistentObject(IQuaneVelDescriptor descriptor, AsyncCallback callback, object state);
        /// <summary>
        /// Both Begin overloads end in the same EndAddPersistentObject, which returns the resulting
        /// persistent data item.
        /// </summary>
        IAsyncResult BeginAddPersistentObject(IQuaneVelDescriptor descriptor, IQuaneVelDescriptor parent, AsyncCallback callback, object state);
        IQuaneVelPersistentDataItem EndAddPersistentObject(IAsyncResult asyncResult);
        IAsyncResult BeginRemovePersistentObject(IQuaneVelDescriptor descriptor, AsyncCallback callback, object state);
        bool EndRemovePersistentObject(IAsyncResult asyncResult);
    }
}
