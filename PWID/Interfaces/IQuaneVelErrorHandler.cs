/*
 * An error list that can be added to, acknowledged and cleared. Each operation is a Begin/End pair
 * taking an invokeid and has a matching event. Entries are read as a read-only Collection of
 * QuaneVelErrorDescriptor.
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
    public interface IQuaneVelErrorHandler
    {
        event EventHandler<QuaneVelEventActionBaseArgs> AcknowledgeEvent;
        IAsyncResult BeginAcknowledge(string invokeid, AsyncCallback callback, object state);
        bool EndAcknowledge(IAsyncResult asyncResult);
        event EventHandler<QuaneVelEventActionErrorDescriptorArgs> AddEvent;
        /// <summary>
        /// Takes the source descriptor and a description text. EndAdd returns the
        /// QuaneVelErrorDescriptor for the new entry.
        /// </summary>
        IAsyncResult BeginAdd(string invokeid, IQuaneVelDescriptor src, string desc, AsyncCallback callback, object state);
        QuaneVelErrorDescriptor EndAdd(IAsyncResult asyncResult);
        IAsyncResult BeginClear(string invokeid, AsyncCallback callback, object state);
        bool EndClear(IAsyncResult asyncResult);
        event EventHandler<QuaneVelEventActionBaseArgs> ClearEvent;
        ReadOnlyCollection<QuaneVelErrorDescriptor> Collection { get; }
    }
}
