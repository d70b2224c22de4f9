/*
 * A scan state for devices behind a communication bridge. Initialization removes the device DTM
 * and starts a scan only if that removal succeeds. HandleState routes the scan result once the
 * communication node is scanned or reports an issue.
 */
using System.Collections.Generic;
using PWBaseAddin.TopologyScan.Classes;
using PWDC.Classes.Data;
using PWDC.Classes.General;
using PWDC.Interfaces;

namespace PWDC.Classes.States
{
  internal class clsStateSearchBridge : clsStateSearchBase
  {
    public clsStateSearchBridge(enumState state, clsStateMachine statemachine)
      : base(state, statemachine)
    {
      RestartOnSelect = true;

      //Possiblity of persistent data needs to be updated
      PersistentDataChange = true;
    }

    public override enumInitializeSuccess InitializeState()
    {
      enumInitializeSuccess retVal;
      retVal = enumInitializeSuccess.Success;

      // When DeviceDtmRemove returns false, no scan starts and the state still reports Success.
      if (Model.DeviceDtmRemove(true))
      {
        IntermediateState = true;

        if (!StartScan())
        {
          retVal = enumInitializeSuccess.Failed;
        }
      }

      return retVal;
    }

    public override void HandleState()
    {
      List<clsTopologyNodeItem> in_List = null;

      if (CommunicationTopologyNode != null)
      {
        if (CommunicationTopologyNode.ScanState == enumTopologyNodeScanState.Scanned)
        {
          in_List = GetScanNodeList(Model.ScanEngineBridge.NodeList);

          if (in_List.Count == 0)
          {
            //Nothing found
            StateMachine.SetStateError(false, "No devices found", "");

            in_List = null;
          }
          else
          {
            //Devices found
            Model.SetDeviceTopologyNodeList(in_List);

            // The choice uses the model's list after SetDeviceTopologyNodeList, not in_List. One
            // device goes straight to SelectDtm; more than one goes to SelectDevice.
            if (Model.DeviceTopologyNodeList.Count == 1)
            {
              //Single device found
              StateMachine.SetState(enumState.SelectDtm);
            }
            else
            {
              //Need to pick one
              StateMachine.SetState(enumState.SelectDevice);
            }
          }
        }
        else if (CommunicationTopologyNode.ScanState == enumTopologyNodeScanState.Issue)
        {
          // Only the first issue is shown. An Issue state with an empty list gets a generic
          // message that names the state.
          if (CommunicationTopologyNode.IssueList.Count > 0)
          {
            StateMachine.SetStateError(false, CommunicationTopologyNode.IssueList[0].Title, CommunicationTopologyNode.IssueList[0].Reason);
          }
          else
          {
            StateMachine.SetStateError(false, "Scan failed", "Unexpected scan state " + CommunicationTopologyNode.ScanState.ToString());
          }
        }
      }

      // This runs for every scan state, including the ones not handled above.
      base.HandleState();
    }
  }
}
