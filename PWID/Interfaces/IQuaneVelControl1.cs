/*
 * Optional extras for a control: an asynchronous show whose End call returns nothing, and a
 * cancellable event through which the control asks to be unloaded.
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
    public interface IQuaneVelControl1
    {
        event EventHandler<QuaneVelEventCancelBaseArgs> RequestUnloadEvent;
        IAsyncResult BeginShow(AsyncCallback callback, object state);
        void EndShow(IAsyncResult asyncResult);
    }
}
