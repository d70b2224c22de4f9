using PWUtil5;
using PWID;
using PWID.Interfaces;
using PWID.Enumerations;

namespace PWUpDownload.BusinessObjects.NodeFunctions {
    /// <summary>
    /// Connect and disconnect end abort at once: no cancellation of the pending call, just the
    /// finished event.
    /// </summary>
    public abstract class ConnectDisconnectBase : NodeFunction {

        public ConnectDisconnectBase(IQuaneVelUIKernel uikernel, IQuaneVelProject proj)
            : base(uikernel, proj) { }

        /// <summary>
        /// The "HEEEEELP, there's time left" answer of the user. Raised first.
        /// On one-by-one case: The state action in progress is preserved "far as GetErrorOnlyNodes()" or possibly other state information.
        /// If the user clicked on "Abort", finish procedure is finally called via NodeFunctionFinishedCallback.
        /// Otherwise, in case of "do not abort" the next step is that node is finally "handled as circle", means: set to NA(for circle experiment possible except connect or upload node relevant) and offline.
        /// </summary>
        public override void Abort() {
            //On Connect/Upload handle just as circle: Don't proceed, just "disconnect" circle node image

            //"Abort typically starts with make all still open online nodes offline again and" (DONE at ProcessNextNode)

            //"set all processed node states to NA, except success node(then offline)".(if user wants to)
            base.Abort();
            // Listeners are told the run is over right away, while a callback still pending finds
            // mAbort set and starts no further node.
            RaiseNodeFunctionFinishedEevent();
        }
    }
}
