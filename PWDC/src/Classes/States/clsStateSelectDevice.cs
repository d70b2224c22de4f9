/*
 * Shows the device topology nodes for the user to choose one. InitializeState copies the model's
 * node list and preselects its first entry. The "Use selected device" action stores the choice in
 * the model and hands the state back through SetNextState, but only when a node is selected.
 * HandleState moves to SelectDtm. The protected constructor lets subclasses reuse this behaviour
 * under another state value.
 */
using System.Collections.Generic;
using PWDC.Classes.Actions;
using PWDC.Classes.Data;
using PWID.Classes;
namespace PWDC.Classes.States
{
		internal class clsStateSelectDevice : clsState
		{
				#region Window

				public const string CBTUSESELECTEDDEVICE = "btUseSelectedDevice";

				#endregion Window

				#region Member

				private List<clsTopologyNodeItem> m_DeviceTopologyNodeList;
				private clsTopologyNodeItem m_SelectedNode;
				#endregion Member

				#region constructor

				protected clsStateSelectDevice( enumState state, clsStateMachine statemachine )
						: base( state, statemachine )
				{
						AddAction(new clsAction(statemachine, CBTUSESELECTEDDEVICE, "Use selected device", null, delegate()
						{
						        // With no selection, the action does nothing and the state machine
						        // stays where it is.
						        if (SelectedNode != null)
						        {
						                Model.SelectedDeviceToplogyNodeItem = SelectedNode;
						                StateMachine.SetNextState(this);
						        }
						        
						}));
				}
				public clsStateSelectDevice( clsStateMachine statemachine )
						: this( enumState.SelectDevice, statemachine )
				{
				}

				#endregion constructor

				#region Methods

				public override enumInitializeSuccess InitializeState()
				{
						enumInitializeSuccess ret = enumInitializeSuccess.Success;

						// The view receives a fresh list built from the model's enumeration, not
						// the model's collection itself.
						List<clsTopologyNodeItem> list = new List<clsTopologyNodeItem>();
						foreach (clsTopologyNodeItem item in Model.DeviceTopologyNodeList)
						{
								list.Add(item);
						}
						DeviceTopologyNodeList = list;
						// An empty list leaves SelectedNode at whatever value it already had.
						if (list.Count>0)
						{
						    SelectedNode = list[0];        
						}

						
						return( ret );
				}

				#endregion Methods

				public override void HandleState()
				{
						StateMachine.SetState(enumState.SelectDtm);
				}
		
				#region Properties

				/// <summary>
				/// Gibt eine Liste der Richtigen Device Nodes zurück
				/// </summary>
				public List<clsTopologyNodeItem> DeviceTopologyNodeList
				{
						get { return m_DeviceTopologyNodeList; }
						// Unlike SelectedNode, this setter raises no change notification.
						protected set { m_DeviceTopologyNodeList = value; }
				}
                
				public clsTopologyNodeItem SelectedNode
				{
                    
						get { return m_SelectedNode; }
						set
						{
						        // The notification fires on every assignment, even when the same
						        // node is assigned again.
						        m_SelectedNode = value;
						        OnPropertyChanged("SelectedNode");
						}
				}

				public override System.Type UIType
				{
						get
						{
								return typeof( Controls.States.ctrlStateWpfSelectDevice );
						}
				}
				#endregion Properties
		}
}
