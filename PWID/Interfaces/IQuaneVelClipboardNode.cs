/*
 * A read-only view of one clipboard node. Through IQuaneVelDescriptor it also carries Id,
 * ObjectTyp and Version. It links back to a catalogue node and to a persistent data item, and it
 * places itself in a tree through Children and Parents. Only Caption has a change event.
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
    public interface IQuaneVelClipboardNode : IQuaneVelDescriptor
    {
        string Address { get; }
        string Caption { get; }
        event EventHandler<QuaneVelEventBaseArgs> CaptionEvent;
        IQuaneVelCatalogueNode CatalogueObject { get; }
        ReadOnlyCollection<IQuaneVelClipboardNode> Children { get; }
        string Comment { get; }
        DateTime CreationDate { get; }
        string DeviceName { get; }
        Icon Icon { get; }
        QuaneVelEnumProjectNodeTyp NodeTyp { get; }
        ReadOnlyCollection<IQuaneVelClipboardNode> Parents { get; }
        string Tagname { get; }
        bool Visible { get; }
        IQuaneVelPersistentDataItem PersistentData { get; }
    }
}
