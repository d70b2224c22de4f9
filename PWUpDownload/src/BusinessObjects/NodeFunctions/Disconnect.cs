/*
 * Disconnects selected device nodes one by one through the NodeFunction sequence. While the tree
 * is walked, device ancestors still flagged as implicitly connected go straight into the work list
 * ahead of the node, so they are disconnected as ordinary entries. The closing disconnect list
 * stays empty because both collection methods are replaced here.
 */
using System;
using System.Collections;
using PWUtil5;
using PWID;
using PWID.Interfaces;
using PWID.Enumerations;

namespace PWUpDownload.BusinessObjects.NodeFunctions {
    public class Disconnect : ConnectDisconnectBase {
        protected override QuaneVelEnumDeviceUseCase UseCase { get { return QuaneVelEnumDeviceUseCase.Online; } }

        protected override ArrayList ForbiddenOnlineStates {
            get {
                ArrayList list = new ArrayList();
                list.Add(QuaneVelEnumNodeOnlineState.NotConnectable);
                list.Add(QuaneVelEnumNodeOnlineState.Offline);
                return list;
            }
        }

        protected override bool InnerExecFunction(UpDownNode node, bool childs) {
            return DisconnectNode(node);
        }
        protected override bool FlagParam { get { return false; } }

        public Disconnect(IQuaneVelUIKernel uikernel, IQuaneVelProject proj) : base(uikernel, proj) { }

        protected override void CollectNodesToDisconnect(UpDownNode n) {
            HandleImplicitlyConnectedParent(n);
        }

        /// <summary>
        /// Recursion reaches the root before adding, so ancestors enter NodeList top-down, for
        /// example grandparent before parent. The cleared flag also stops DisconnectNode from
        /// redirecting a later child's disconnect to this ancestor.
        /// </summary>
        protected override void HandleImplicitlyConnectedParent(UpDownNode node) {//Overloaded Method

            if (node != null && node.Parent != null) {
                HandleImplicitlyConnectedParent(node.Parent);
            }

            if (node != null && node.Type == QuaneVelEnumProjectNodeTyp.Device && node.IsImplicitlyConnected && !NodeList.Contains(node)) {
                NodeList.Add(node);//overwrite the constructors config
                node.IsImplicitlyConnected = false;//won't disconnect them twice
            }
        }

        /// <summary>
        /// Respect circle nodes and don't disconnect them(because the circling experiment is still validated).
        /// </summary>
        /// <param name="node"></param>
        protected override void Execute(UpDownNode node) {
            // Offline nodes are reported as successes. Otherwise the forbidden Offline state would
            // make PreExecution refuse them and mark an error.
            if (node.OnlineState == QuaneVelEnumNodeOnlineState.Offline) {
                ProcessNextNode(node, true);
                return;
            }

            base.Execute(node);
        }

        public override String Name { get { return "Disconnect Nodefunction"; } }
    }
}
