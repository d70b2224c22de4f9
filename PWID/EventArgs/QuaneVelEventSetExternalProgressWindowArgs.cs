/*
 * Args asking a handler to supply an external progress window. The args give the source, the title
 * and a callback for when the window is loaded. Handled and ProgressWindow are publicly settable,
 * so they are how the handler returns its answer.
 */
using System;
using PWID.Classes;
using PWID.Enumerations;
using PWID.Interfaces;

namespace PWID.EventArgs
{
    public class QuaneVelEventSetExternalProgressWindowArgs : QuaneVelEventBaseArgs
    {
        public IQuaneVelDescriptor Source { get; private set; }
        public string Title { get; private set; }
        public EventHandler<QuaneVelEventWindowArgs> WindowloadedCallback { get; private set; }
        /// <summary>
        /// Settable by the handler, unlike the read-only Source, Title and callback.
        /// </summary>
        public bool Handled { get; set; }
        public IQuaneVelWindow ProgressWindow { get; set; }

        public QuaneVelEventSetExternalProgressWindowArgs(string invokeId, IQuaneVelDescriptor source, string title, EventHandler<QuaneVelEventWindowArgs> windowloadedCallback) : base(invokeId)
        {
            Source = source;
            Title = title;
            WindowloadedCallback = windowloadedCallback;
        }
    }
}
