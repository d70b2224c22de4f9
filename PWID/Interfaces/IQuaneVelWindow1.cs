/*
 * Extends IQuaneVelWindow with a CancellationToken for progress and a BeginUnload overload taking
 * a verbose flag, with no End method of its own.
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
    public interface IQuaneVelWindow1 : IQuaneVelWindow
    {
        CancellationToken ProgressCancellationToken { get; }
        IAsyncResult BeginUnload(string invokeid, bool verbose, AsyncCallback callback, object state);
    }
}
