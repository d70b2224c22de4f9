/*
 * Declares the contract of an add-in kernel. It extends the descriptor with the add-in type and a
 * language id and raises MenuChangedEvent. Every operation is a Begin/End pair: BeginInitialise
 * receives the UI kernel, and the End methods return a bool, a menu collection or a string.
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
    public interface IQuaneVelAddinKernel : IQuaneVelDescriptor
    {
        QuaneVelEnumAddinTyp AddinTyp { get; }
        int Language { get; }
        event EventHandler<QuaneVelEventMenuChangedArgs> MenuChangedEvent;
        IAsyncResult BeginInitialise(IQuaneVelUIKernel kernel, AsyncCallback callback, object state);
        bool EndInitialise(IAsyncResult asyncResult);
        IAsyncResult BeginGetMenu(QuaneVelEnumMenuTyp typ, IQuaneVelProjectNode node, AsyncCallback callback, object state);
        ReadOnlyCollection<QuaneVelMenuItem> EndGetMenu(IAsyncResult asyncResult);
        /// <summary>
        /// Takes an int language id, the same type as the Language property.
        /// </summary>
        IAsyncResult BeginSetLanguage(int languageid, AsyncCallback callback, object state);
        bool EndSetLanguage(IAsyncResult asyncResult);
        IAsyncResult BeginStartApplication(QuaneVelEnumUserinterfaceType typ, string typinfo, AsyncCallback callback, object state);
        /// <summary>
        /// Returns a string; BeginTerminateApplication below likewise takes a string refid.
        /// </summary>
        string EndStartApplication(IAsyncResult asyncResult);
        IAsyncResult BeginTerminateApplication(string refid, AsyncCallback callback, object state);
        bool EndTerminateApplication(IAsyncResult asyncResult);
        IAsyncResult BeginUnload(AsyncCallback callback, object state);
        bool EndUnload(IAsyncResult asyncResult);
    }
}
