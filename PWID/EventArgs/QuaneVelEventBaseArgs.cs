/*
 * Root of every args type in this namespace; it holds only the invoke id.
 */
namespace PWID.EventArgs
{
    public class QuaneVelEventBaseArgs : System.EventArgs
    {
        public string InvokeId { get; private set; }

        /// <summary>
        /// The parameterless form stores an empty string, not null, as the invoke id.
        /// </summary>
        public QuaneVelEventBaseArgs() : this("") { }

        public QuaneVelEventBaseArgs(string invokeId)
        {
            InvokeId = invokeId;
        }
    }
}
