/*
 * Saves and restores a profile as one string. EndGetInformation returns the datastream,
 * BeginSetInformation takes one back, and EndSetInformation reports success as bool.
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
    public interface IQuaneVelProfileInformation
    {
        IAsyncResult BeginGetInformation(AsyncCallback callback, object state);
        string EndGetInformation(IAsyncResult asyncResult);
        IAsyncResult BeginSetInformation(string datastream, AsyncCallback callback, object state);
        bool EndSetInformation(IAsyncResult asyncResult);
    }
}
