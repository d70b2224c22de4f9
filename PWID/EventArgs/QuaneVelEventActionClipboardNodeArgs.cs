/*
 * Action result args that add the clipboard node the action concerned to the base's invoke id,
 * success flag and exception; every property is read-only outside the constructor.
 */
using System;
using PWID.Classes;
using PWID.Enumerations;
using PWID.Interfaces;

namespace PWID.EventArgs
{
    public class QuaneVelEventActionClipboardNodeArgs : QuaneVelEventActionBaseArgs
    {
        public IQuaneVelClipboardNode ClipboardNode { get; private set; }

        public QuaneVelEventActionClipboardNodeArgs(string invokeId, bool success, Exception exception, IQuaneVelClipboardNode node) : base(invokeId, success, exception)
        {
            ClipboardNode = node;
        }
    }
}
