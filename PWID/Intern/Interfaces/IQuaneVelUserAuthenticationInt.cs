/*
 * Adds a lifecycle to the public user view: initialisation with the kernel, login, language
 * switching and termination. Each is a Begin/End pair whose End returns a bool, except
 * EndTerminate.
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
    public interface IQuaneVelUserAuthenticationInt : IQuaneVelUserAuthentication
    {
        IAsyncResult BeginInitialise(IQuaneVelKernel kernel, AsyncCallback callback, object state);
        bool EndInitialise(IAsyncResult asyncResult);
        /// <summary>
        /// BeginLogin takes no user arguments; the user data is exposed through the inherited
        /// properties.
        /// </summary>
        IAsyncResult BeginLogin(AsyncCallback callback, object state);
        bool EndLogin(IAsyncResult asyncResult);
        IAsyncResult BeginSetLanguage(int languageid, AsyncCallback callback, object state);
        bool EndSetLanguage(IAsyncResult asyncResult);
        IAsyncResult BeginTerminate(AsyncCallback callback, object state);
        void EndTerminate(IAsyncResult asyncResult);
    }
}
