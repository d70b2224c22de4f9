/*
 * Connects selected device nodes one at a time on top of the NodeFunction sequence. Execute starts
 * an asynchronous connect, its callback reports back, and the base moves on to the next node. At
 * the end nothing implicitly connected is disconnected again, so the connections stay open.
 */
using System;
using System.Collections;
using PWUtil5;
using PWID;
using PWID.Interfaces;
using PWID.Enumerations;

namespace PWUpDownload.BusinessObjects.NodeFunctions {
    public class Connect : ConnectDisconnectBase {

        protected override QuaneVelEnumDeviceUseCase UseCase { get { return QuaneVelEnumDeviceUseCase.Online; } }

        protected override ArrayList ForbiddenOnlineStates {
            get {
                ArrayList list = new ArrayList();
                list.Add(QuaneVelEnumNodeOnlineState.NotConnectable);
                list.Add(QuaneVelEnumNodeOnlineState.Online);
                list.Add(QuaneVelEnumNodeOnlineState.Connected);
                return list;
            }
        }


        protected override bool InnerExecFunction(UpDownNode node, bool childs) {
            return ConnectNode(node.ID, childs);
        }
        protected override bool FlagParam { get { return false; } }

        public Connect(IQuaneVelUIKernel uikernel, IQuaneVelProject proj) : base(uikernel, proj) { }

        /// <summary>
        /// Online or Connected nodes count as successes here. Otherwise the forbidden list would
        /// make PreExecution refuse them, and the node would be logged as an error.
        /// </summary>
        protected override void Execute(UpDownNode node) {
            if (node.OnlineState == QuaneVelEnumNodeOnlineState.Online || node.OnlineState == QuaneVelEnumNodeOnlineState.Connected) {
                ProcessNextNode(node, true);
                return;
            }

            base.Execute(node);
        }

        protected override void DisconnectImplicitlyConnectedNodesAndFinish() {//Circle nodes and leafs cannot call this function
            //do nothing
            Finish();
        }

        public override String Name { get { return "Connect Nodefunction"; } }
    }
}
