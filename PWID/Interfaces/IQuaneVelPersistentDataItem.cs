/*
 * A tree of named values. Each item has a Name and a settable Value, and child items are added,
 * fetched and removed by name. An item also holds a settable parent id and sort position, plus a
 * Changed flag with ChangedEvent. Clone returns another item of the same interface.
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
    public interface IQuaneVelPersistentDataItem
    {
        string ParentId { get; set; }
        QuaneVelEnumObjectTyp ObjectType { get; }
        string PWDOId { get; }
        int SortPos { get; set; }
        IQuaneVelPersistentDataItem AddItem(string name, object initialvalue);
        bool Changed { get; }
        event EventHandler<QuaneVelEventBaseArgs> ChangedEvent;
        IQuaneVelPersistentDataItem Clone();
        IQuaneVelPersistentDataItem GetItem(string name);
        ReadOnlyCollection<IQuaneVelPersistentDataItem> Items { get; }
        string Name { get; }
        bool RemoveItem(string name);
        object Value { get; set; }
    }
}
