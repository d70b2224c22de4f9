/*
 * Declares a log. Each entry links a source descriptor, a destination descriptor, a log type and a
 * description. Entries are added and cleared through Begin/End pairs and read back as a read-only
 * Collection. LogActive has its own change event.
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
    public interface IQuaneVelLog
    {
        event EventHandler<QuaneVelEventActionLogDescriptorArgs> AddEvent;
        IAsyncResult BeginAdd(string invokeid, IQuaneVelDescriptor src, IQuaneVelDescriptor dest, QuaneVelEnumLogTyp typ, string desc, AsyncCallback callback, object state);
        QuaneVelLogDescriptor EndAdd(IAsyncResult asyncResult);
        IAsyncResult BeginClear(string invokeid, AsyncCallback callback, object state);
        bool EndClear(IAsyncResult asyncResult);
        event EventHandler<QuaneVelEventActionBaseArgs> ClearEvent;
        ReadOnlyCollection<QuaneVelLogDescriptor> Collection { get; }
        bool LogActive { get; }
        /// <summary>
        /// LogEvent uses QuaneVelEventLogDescriptorArgs, not the action-style arguments that
        /// AddEvent carries.
        /// </summary>
        event EventHandler<QuaneVelEventLogDescriptorArgs> LogEvent;
        event EventHandler<QuaneVelEventBaseArgs> LogActiveEvent;
    }
}
