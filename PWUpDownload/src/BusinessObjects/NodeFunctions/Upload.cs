/*
 * Uploads each selected device node, bringing an offline node online for the transfer and taking
 * it offline again afterwards. Each successful callback re-enters InnerExecFunction as long as
 * ActionFinished is false, so the current ActionState picks the next phase: START, CONNECT,
 * UPLOAD, DISCONNECT for an offline node, and START, UPLOAD for one already online.
 */
using System;
using System.Collections;
using PWID;
using PWID.Interfaces;
using PWID.Enumerations;


namespace PWUpDownload.BusinessObjects.NodeFunctions {
    public class Upload : UploadDownloadBase {

        /// <summary>
        /// Remembered from the START step so that the UPLOAD step and ActionFinished know whether a
        /// disconnect is still owed.
        /// </summary>
        private Boolean m_NeedsConnect;
        protected override QuaneVelEnumDeviceUseCase UseCase { get { return QuaneVelEnumDeviceUseCase.Local; } }

        protected override ArrayList ForbiddenOnlineStates {
            get {
                ArrayList list = new ArrayList();
                list.Add(QuaneVelEnumNodeOnlineState.NotConnectable);
                return list;
            }
        }

        protected override bool InnerExecFunction(UpDownNode node, bool childs) {
            bool returnValue = false;
            switch (ActionState) {
                case ACTIONSTATE.START:
                    if (node.OnlineState == QuaneVelEnumNodeOnlineState.Offline) {
                        m_NeedsConnect = true;
                        returnValue = ConnectNode(node.ID, childs);
                    } else {
                        m_NeedsConnect = false;
                        returnValue = UploadNode(node.ID, childs);
                    }
                    break;
                case ACTIONSTATE.CONNECT:
                    returnValue = UploadNode(node.ID, childs);
                    break;
                // Reached only when m_NeedsConnect is true, since otherwise ActionFinished has
                // already ended this node after the upload.
                case ACTIONSTATE.UPLOAD:
                    if (m_NeedsConnect) {
                        returnValue = DisconnectNode(node);
                    }
                    break;
                default:
                    break;
            }
            return returnValue;
        }

        public override bool ActionFinished {
            get {
                bool returnValue = false;
                switch (ActionState) {
                    // After UPLOAD the answer is true only if the node was already online.
                    // Otherwise the disconnect step still follows.
                    case ACTIONSTATE.UPLOAD:
                        returnValue = !m_NeedsConnect;
                        break;
                    case ACTIONSTATE.DISCONNECT:
                        returnValue = true;
                        break;
                    default:
                        break;
                }
                return returnValue;
            }
        }
        protected override bool FlagParam { get { return false; } }


        public Upload(IQuaneVelUIKernel uikernel, IQuaneVelProject proj) : base(uikernel, proj) { }
        public override String Name { get { return "Upload Nodefunction"; } }
    }
}
