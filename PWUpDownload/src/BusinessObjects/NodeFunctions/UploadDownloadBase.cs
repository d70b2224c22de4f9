/*
 * Shared base of Upload and Download: skipped nodes without the use case become NOT_SUPPORTED, and
 * Abort cancels the running transfer.
 */
using System;
using PWUtil5;
using PWID;
using PWID.Interfaces;
using PWID.Enumerations;

namespace PWUpDownload.BusinessObjects.NodeFunctions {
    public abstract class UploadDownloadBase : NodeFunction {

        protected UploadDownloadBase(IQuaneVelUIKernel uikernel, IQuaneVelProject proj) : base(uikernel, proj) { }

        protected override void SetNotSupportedWhenUpOrDownloadIsExecuted(UpDownNode node) {
            node.NodeState = NodeState.NOT_SUPPORTED;
        }

        /// <summary>
        /// Left empty, so a callback arriving after the executed node was cleared or aborted ends
        /// nothing here.
        /// </summary>
        protected override void CompleteFinishProcessIfNotAlreadyDone(Boolean success) { 
            //nothing to do, because Connect/Disconnect is executed due to registered callbacks
        }

        /// <summary>
        /// mAbort stops further nodes from starting. The closing disconnect phase starts here only
        /// when every pending cancel succeeds, and with no node running nothing more happens.
        /// </summary>
        public override void Abort() {
            mAbort = true;
            
            if (ExecutedNode != null) {
                PWDebug.ShowData(null, 0, "UpDownloadManager: CANCELLING current action for node id " + ExecutedNode.ID + ".");
                bool exSuccess = CancelAction();
                if (exSuccess) {
                    base.DisconnectImplicitlyConnectedNodesAndFinish();
                }
                PWDebug.ShowData(null, 0, "UpDownloadManager: CANCELLING started=" + exSuccess + ".");
            }
        }
    }
}
