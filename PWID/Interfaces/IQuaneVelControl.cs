/*
 * Lifecycle of a hosted user-interface control: initialise it against a window, a source
 * descriptor and a user-interface type, switch its language, then unload it. Each step is a
 * Begin/End pair whose End call returns bool and takes the IAsyncResult from its Begin call.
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
    public interface IQuaneVelControl
    {
        int Language { get; }
        Size StandardSize { get; }
        event EventHandler<QuaneVelEventBaseArgs> StandardSizeChanged;
        IAsyncResult BeginInitialise(IQuaneVelWindow wnd, IQuaneVelDescriptor srcobj, QuaneVelEnumUserinterfaceType typ, string typinfo, AsyncCallback callback, object state);
        bool EndInitialise(IAsyncResult asyncResult);
        IAsyncResult BeginSetLanguage(int languageid, AsyncCallback callback, object state);
        bool EndSetLanguage(IAsyncResult asyncResult);
        IAsyncResult BeginUnload(AsyncCallback callback, object state);
        bool EndUnload(IAsyncResult asyncResult);
    }
}
