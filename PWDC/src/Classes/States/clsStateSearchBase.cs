namespace PWDC.Classes.States
{
	using System;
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
	internal class clsStateSearchBase : clsStateWaitDialog
	{
		#region private fields

		/// <summary>indicates whether we scan a bridge or a normal device</summary>
		private bool m_BridgeMode = false;

		private clsTopologyNode m_CommunicationTopologyNode;
		#endregion

		#region construction and initialisation

		/// <summary>Initializes a new instance of the <see cref="clsStateSearchBase" /> class.</summary>
		/// <param name="state">the state</param>
		/// <param name="statemachine">reference to state machine</param>
		public clsStateSearchBase(enumState state, clsStateMachine statemachine)
			: base(state, statemachine)
		{
			// Unlike other wait dialogs, search states stay on the stack, restart when selected
			// again, and mark a persistent change.
			this.RestartOnSelect = true;
			this.PersistentDataChange = true;
			this.StackState = true;
			// SearchBridge uses the bridge scan engine for node listing and cancel, and every
			// other state uses the device engine.
			this.m_BridgeMode = state == enumState.SearchBridge;
			this.Title = this.Addin.GetText(enumTextItem.ScanActive);

			// Inform the top node
			this.SetDescription(this.Model.CurrentScanTopologyNode);

			// Subscribe
			this.Model.ScanProgress += new System.EventHandler<PWDC.Classes.General.clsReadonlyEventArgs<string>>(this.Model_ScanProgress);
			// These handlers keep StateText1/StateText2 in step with the model's scan progress.
			this.Model.ScanNodeStart += new System.EventHandler<PWDC.Classes.General.clsReadonlyEventArgs<PWBaseAddin.TopologyScan.Classes.clsTopologyNode>>(this.Model_ScanNodeStart);
		}
		#endregion

		#region protected methods
		/// <summary>
		/// Collects the direct children of the scanned communication node. A channel child is
		/// replaced by its own children, one level deep only.
		/// </summary>
		protected List<clsTopologyNodeItem> GetScanNodeList(List<clsTopologyNode> nodelist)
		{
			List<clsTopologyNodeItem> returnValue = new List<clsTopologyNodeItem>();

			clsScanEngine scanEngine = null;
			if (this.m_BridgeMode)
			{
				scanEngine = this.Model.ScanEngineBridge;
			}
			else
			{
				scanEngine = this.Model.ScanEngineDevice;
			}

			foreach (clsTopologyNode item in scanEngine.NodeList)
			{
				if (item.Parent == this.m_CommunicationTopologyNode)
				{
					if (item.NodeType == enumTopologyNodeType.ProjectChannel)
					{
						foreach (clsTopologyNode item2 in scanEngine.NodeList)
						{
							if (item2.Parent == item)
							{
								returnValue.Add(new clsTopologyNodeItem(this.Model, item2));
							}
						}
					}
					else
					{
						returnValue.Add(new clsTopologyNodeItem(this.Model, item));
					}
				}
			}

			return returnValue;
		}

		protected bool StartScan()
		{
			bool returnValue = false;
			// Returns false when the model returns no channel node.
			this.m_CommunicationTopologyNode = this.Model.StartScan(this.m_BridgeMode);
			if (this.m_CommunicationTopologyNode != null)
			{
				returnValue = true;
			}

			return returnValue;
		}

		/// <summary>Handles this UI state</summary>
		public override void HandleState()
		{
			// Clearing the node makes a scan result handled once. Subclasses must read it before
			// calling this.
			this.m_CommunicationTopologyNode = null;
			base.HandleState();
		}

		/// <summary>This overridable function is called, when the initialization of the state is called</summary>
		/// <returns>true, if success</returns>
		public override enumInitializeSuccess InitializeState()
		{
			enumInitializeSuccess returnValue = enumInitializeSuccess.Success;
			// Starts from the model's current progress text rather than an empty line.
			this.StateText1 = this.Model.CurrentScanProgress;
			return returnValue;
		}

		/// <summary>This overridable function is called, when Cancel button is clicked</summary>
		protected override void OnCancel()
		{
			clsScanEngine scanEngine = null;
			if (this.m_BridgeMode)
			{
				scanEngine = this.Model.ScanEngineBridge;
			}
			else
			{
				scanEngine = this.Model.ScanEngineDevice;
			}

			// A missing engine is ignored, so cancel does nothing.
			if (scanEngine != null)
			{
				scanEngine.StopScan();
			}
		}
		#endregion

		#region protected properties

		/// <summary>Gets the topology node of the scanned communication channel</summary>
		protected clsTopologyNode CommunicationTopologyNode
		{
			get
			{
				return this.m_CommunicationTopologyNode;
			}
		}
		#endregion

		#region private methods

		/// <summary>Sets the node description of the UI</summary>
		/// <param name="node">the scan node</param>
		private void SetDescription(clsTopologyNode node)
		{
			if (node != null)
			{
				this.StateText2 = this.Addin.GetText(enumTextItem.ScanChannel, node.DeviceName);
			}
			else
			{
				this.StateText2 = "";
			}
		}

		/// <summary>Occurs on topology scan progress</summary>
		/// <param name="sender">sender object</param>
		/// <param name="e">event parameter</param>
		private void Model_ScanProgress(object sender, PWDC.Classes.General.clsReadonlyEventArgs<string> e)
		{
			this.StateText1 = e.Parameter;
		}

		/// <summary>Occurs when a new node will be processed</summary>
		/// <param name="sender">sender object</param>
		/// <param name="e">event parameter</param>
		private void Model_ScanNodeStart(object sender, PWDC.Classes.General.clsReadonlyEventArgs<PWBaseAddin.TopologyScan.Classes.clsTopologyNode> e)
		{
			this.SetDescription(e.Parameter);
		}
		#endregion
	}
}
