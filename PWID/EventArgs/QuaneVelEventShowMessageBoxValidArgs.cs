/*
 * Cancelable args for showing a message box: source, message, title and type. Only Cancel and
 * MsgReturn can be set from outside, so a handler returns its result through them.
 */
using System;
using PWID.Classes;
using PWID.Enumerations;
using PWID.Interfaces;

namespace PWID.EventArgs
{
    public class QuaneVelEventShowMessageBoxValidArgs : QuaneVelEventCancelBaseArgs
    {
        public IQuaneVelDescriptor Source { get; private set; }
        public string Message { get; private set; }
        public string Title { get; private set; }
        public QuaneVelEnumMessageTypes Typ { get; private set; }
        /// <summary>
        /// Starts at the enum's zero value until a handler assigns the user's answer.
        /// </summary>
        public QuaneVelEnumMessageReturn MsgReturn { get; set; }

        public QuaneVelEventShowMessageBoxValidArgs(string invokeId, IQuaneVelDescriptor source, string message, string title, QuaneVelEnumMessageTypes typ) : base(invokeId)
        {
            Source = source;
            Message = message;
            Title = title;
            Typ = typ;
        }
    }
}
