/*
 * A device selection step that checks whether the chosen device is a known communication bridge. A
 * catalogue match counts only if the gateway catalogue holds it, found by DTM id and name, and its
 * bridge flag is set. A valid bridge is stored on the selected topology node and leads to
 * SearchBridge; otherwise the flow goes to SelectDtm.
 */
using System;
using PWBaseAddin.TopologyScan.Classes;
using PWDC.Classes.Data;
using PWDC.Classes.General;
using PWDC.Controls.States;
using PWDC.Interfaces;

namespace PWDC.Classes.States
{
  internal class clsStateSelectBridgeDevice : clsStateSelectDevice
  {
    public clsStateSelectBridgeDevice(enumState state, clsStateMachine statemachine)
      : base(state, statemachine)
    { }

    public override Type UIType
    {
      get { return typeof(ctrlStateWpfSelectDevice); }
    }

    public override void HandleState()
    {
      int fullMatchCount;
      clsCatalogueMatch selectedCatalogueMatch;
      clsCatalogueItemCommunication gatewayItem;

      selectedCatalogueMatch = Model.GetCatalogueMatch(false, null, out fullMatchCount);

      if (selectedCatalogueMatch != null)
      {
        //Bridge needs to be in gateway catalogue
        gatewayItem = Model.GetGatewayItem(selectedCatalogueMatch.CatalogueNode.DTMId, selectedCatalogueMatch.CatalogueNode.Name);

        //Needs to be communication bridge
        if (gatewayItem == null || gatewayItem.PWDCInfo.Bridge == false)
        {
          //Nope
          selectedCatalogueMatch = null;
        }
        else
        {
          //Get DTM for bridge
          Model.SetBridgeItem(Model.SelectedDeviceToplogyNodeItem, gatewayItem, true);
        }
      }

      if (selectedCatalogueMatch != null)
      {
        //Bridge item finished, now DTM will be searched
        StateMachine.SetState(enumState.SearchBridge);
      }
      else
      {
        //Select new bridge type
        StateMachine.SetState(enumState.SelectDtm);
      }
    }
  }
}
