/*
 * Runs the device search. InitializeState either jumps straight to the device parameters, when a
 * scan template and a user-selected device already exist, or starts a scan. HandleState turns the
 * finished scan into the next state. The devices found below the scanned channel decide between an
 * error, DTM selection, bridge search, bridge-device selection and plain device selection. A scan
 * that ends with issues is reported as an error.
 */
namespace PWDC.Classes.States
{
	using System.Collections.Generic;
	using PWDC.Classes.Actions;
	using PWDC.Classes.Data;
	using PWDC.Classes.Extensions;
	using PWDC.Classes.Functions;
	using PWDC.Classes.ViewModel;
	using PWDC.Controls.States;
	using PWID.Classes;
	using PWID.Enumerations;
	using PWID.Interfaces;
	using PWUtil.Language.Classes;
	using PWBaseAddin.TopologyScan.Classes;
	using PWDC.Classes.General;

	/// <summary>state when searching the device or bridge</summary>
	internal class clsStateSearch : clsStateSearchBase
	{
		#region construction and initialisation

		/// <summary>Initializes a new instance of the <see cref="clsStateSearch" /> class.</summary>
		/// <param name="state">the state</param>
		/// <param name="statemachine">reference to state machine</param>
		public clsStateSearch(enumState state, clsStateMachine statemachine)
			: base(state, statemachine)
		{

		}
		#endregion

		#region publicpverridden methods

		/// <summary>This overridable function is called, when the initialization of the state is called</summary>
		/// <returns>true, if success</returns>
		public override enumInitializeSuccess InitializeState()
		{
			enumInitializeSuccess returnValue = enumInitializeSuccess.Success;
			// The shortcut applies only when this instance stands for the Search state, because
			// the constructor accepts any state value.
			if (State == enumState.Search && this.Model.MyScanTemplate != null && this.Model.UserSelectedDeviceNode != null)
			{
				// The else branch clears this flag, so a value set by an earlier initialization of
				// the same instance does not remain.
				this.IntermediateState = true;
				this.StateMachine.SetState(enumState.DeviceParameter);
				// SuccessStateChanged tells the caller that another state has already been set.
				returnValue = enumInitializeSuccess.SuccessStateChanged;
			}
			else
			{
				this.IntermediateState = false;
				// The device DTM (and the bridge DTM) go out of the project first, so that the scan runs
				// below the channel. The scan only starts when both removes succeed. Otherwise Success is
				// returned without a scan.
				if (this.Model.DeviceDtmRemove(true) && this.Model.BridgeDtmRemove(true))
				{
					if (!this.StartScan())
					{
						// Failed means Model.StartScan returned no communication node.
						returnValue = enumInitializeSuccess.Failed;
					}
				}
			}

			return returnValue;
		}

		/// <summary>Handles this UI state</summary>
		public override void HandleState()
		{
			List<clsTopologyNodeItem> nodeList = null;
			// This is null when no scan was started, or after an earlier HandleState, because the
			// base call below clears it. Scan states other than Scanned or Issue also cause no
			// transition here.
			if (this.CommunicationTopologyNode != null)
			{
				if (this.CommunicationTopologyNode.ScanState == enumTopologyNodeScanState.Scanned)
				{
					// GetScanNodeList returns the children of the scanned channel. A channel child
					// is replaced by its own children.
					nodeList = this.GetScanNodeList(this.Model.ScanEngineDevice.NodeList);
					if (nodeList.Count == 0)
					{
						this.StateMachine.SetStateError(false, "No devices found");
						nodeList = null;
					}
					else
					{
						this.Model.SetDeviceTopologyNodeList(nodeList);
						// Unless the configuration forces the selection list, a single found
						// device goes directly to bridge search or DTM selection.
						if (!this.StateMachine.Configuration.AlwaysShowDeviceSelect && this.Model.DeviceTopologyNodeList.Count == 1)
						{
							int fullMatchCount = 0;
							clsCatalogueMatch match = this.Model.GetCatalogueMatch(false, null, out fullMatchCount);
							if (match != null)
							{
								clsCatalogueItemCommunication gatewayItem = this.Model.GetGatewayItem(match.CatalogueNode.DTMId, match.CatalogueNode.Name);
								// A catalogue match counts only when its gateway item exists and
								// is flagged as a bridge. Otherwise the match is dropped and DTM
								// selection follows.
								if (gatewayItem == null || !gatewayItem.PWDCInfo.Bridge)
								{
									match = null;
								}
								else
								{
									// The single device is stored as the bridge item before the
									// switch to SearchBridge.
									this.Model.SetBridgeItem(this.Model.DeviceTopologyNodeList[0], gatewayItem, false);
								}
							}

							if (match != null)
							{
								this.StateMachine.SetState(enumState.SearchBridge);
							}
							else
							{
								this.StateMachine.SetState(enumState.SelectDtm);
							}
						}
						else
						{
							// Any device whose match has a bridge gateway selects the
							// bridge-device list. For example, three devices with one bridge match
							// lead to SelectBridgeDevice.
							bool bridgeRequired = false;
							int fullMatchCount;
							foreach (clsTopologyNodeItem item in nodeList)
							{
								fullMatchCount = 0;
								clsCatalogueMatch match = this.Model.GetCatalogueMatch(false, item, out fullMatchCount);
								if (match != null)
								{
									clsCatalogueItemCommunication gatewayItem = this.Model.GetGatewayItem(match.CatalogueNode.DTMId, match.CatalogueNode.Name);
									if (gatewayItem == null || !gatewayItem.PWDCInfo.Bridge)
									{
										match = null;
									}
									else
									{
										bridgeRequired = true;
									}
								}
							}

							if (bridgeRequired)
							{
								this.StateMachine.SetState(enumState.SelectBridgeDevice);
							}
							else
							{
								this.StateMachine.SetState(enumState.SelectDevice);
							}
						}
					}
				}
				else if (this.CommunicationTopologyNode.ScanState == enumTopologyNodeScanState.Issue)
				{
					// The title and reason of the first issue become the error text. An empty
					// issue list gives a generic message.
					if (this.CommunicationTopologyNode.IssueList.Count > 0)
					{
						this.StateMachine.SetStateError(false, this.CommunicationTopologyNode.IssueList[0].Title, this.CommunicationTopologyNode.IssueList[0].Reason);
					}
					else
					{
						this.StateMachine.SetStateError(false, "Scan failed", "Unexpected scan state " + this.CommunicationTopologyNode.ScanState.ToString());
					}
				}
			}

			// The base call clears the communication node, so a scan result is acted on only once.
			base.HandleState();
		}
		#endregion
	}
}
