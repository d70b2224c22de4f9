/*
 * The internal lifecycle of the database on top of IQuaneVelDatabase. It covers initialisation
 * with the kernel, language switching, termination, and loading, resetting and saving data or
 * templates by name. Every operation is a Begin/End pair; all End calls except EndTerminate return
 * a bool. Messages come out through MessageEvent.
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
    public interface IQuaneVelDatabaseInt : IQuaneVelDatabase
    {
        int Language { get; }
        event EventHandler<QuaneVelEventMessageArgs> MessageEvent;
        IAsyncResult BeginInitialise(IQuaneVelKernel kernel, AsyncCallback callback, object state);
        bool EndInitialise(IAsyncResult asyncResult);
        IAsyncResult BeginSetLanguage(int languageid, AsyncCallback callback, object state);
        bool EndSetLanguage(IAsyncResult asyncResult);
        IAsyncResult BeginTerminate(AsyncCallback callback, object state);
        void EndTerminate(IAsyncResult asyncResult);
        /// <summary>
        /// Data and templates have separate Load and Save pairs, each keyed by a name string, while
        /// Reset exists only for data.
        /// </summary>
        IAsyncResult BeginLoadData(string name, AsyncCallback callback, object state);
        bool EndLoadData(IAsyncResult asyncResult);
        IAsyncResult BeginLoadTemplate(string name, AsyncCallback callback, object state);
        bool EndLoadTemplate(IAsyncResult asyncResult);
        IAsyncResult BeginResetData(string name, AsyncCallback callback, object state);
        bool EndResetData(IAsyncResult asyncResult);
        IAsyncResult BeginSaveData(string name, AsyncCallback callback, object state);
        bool EndSaveData(IAsyncResult asyncResult);
        IAsyncResult BeginSaveTemplate(string name, AsyncCallback callback, object state);
        bool EndSaveTemplate(IAsyncResult asyncResult);
    }
}
