/*
 * Downloads each selected device node, connecting it first when it is offline and disconnecting it
 * again afterwards. After each successful callback the base calls InnerExecFunction again while
 * ActionFinished is false, so ActionState steps through the phases: an offline node goes START,
 * CONNECT, DOWNLOAD, DISCONNECT and then the next node, and an online node goes START, DOWNLOAD
 * and is done.
 */
using System;
using System.Collections;
using PWUtil5;
using PWID;
using PWID.Interfaces;
using PWID.Enumerations;

namespace PWUpDownload.BusinessObjects.NodeFunctions {
    public class Download : UploadDownloadBase {

        /// <summary>
        /// Set only in the START step. It records whether this function opened the connection and
        /// must close it after the download.
        /// </summary>
        private bool m_NeedsConnect;

        protected override QuaneVelEnumDeviceUseCase UseCase { get { return QuaneVelEnumDeviceUseCase.Server; } }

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
                        returnValue = DownloadNode(node.ID, childs);
                    }
                    break;
                case ACTIONSTATE.CONNECT:
                    returnValue = DownloadNode(node.ID, childs);
                    break;
                case ACTIONSTATE.DOWNLOAD:
                    if (m_NeedsConnect) {
                        returnValue = DisconnectNode(node);
                    }
                    break;
                default:
                    break;
            }
            return returnValue;
        }

        /// <summary>
        /// Read after a successful callback: false makes the base run InnerExecFunction again for
        /// the next phase, and true moves on to the next node. After CONNECT it is false, so the
        /// download follows.
        /// </summary>
        public override bool ActionFinished {
            get {
                bool returnValue = false;
                switch (ActionState) {
                    case ACTIONSTATE.DOWNLOAD:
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

    
        public Download(IQuaneVelUIKernel uikernel, IQuaneVelProject proj) : base(uikernel, proj) { }       
        public override String Name { get { return "Download Nodefunction"; } }
    }
}
