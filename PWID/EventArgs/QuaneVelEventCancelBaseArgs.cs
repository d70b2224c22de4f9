/*
 * Adds Cancel, the one property here that handlers can set; it starts false.
 */
namespace PWID.EventArgs
{
    public class QuaneVelEventCancelBaseArgs : QuaneVelEventBaseArgs
    {
        public bool Cancel { get; set; }

        public QuaneVelEventCancelBaseArgs() { }

        public QuaneVelEventCancelBaseArgs(string invokeId) : base(invokeId) { }
    }
}
