namespace PWDC.Classes.States
{
	using System;
	using System.Collections.Generic;
	using PWDC.Classes.Actions;
	using PWDC.Classes.Data;
	using PWDC.Classes.Extensions;
	using PWDC.Classes.Functions;
	using PWDC.Controls.States;
	using PWID.Classes;
	using PWID.Enumerations;
	using PWID.Interfaces;
	using PWUtil.Language.Classes;
	using PWBaseAddin.TopologyScan.Classes;

	/// <summary>state when selecting a device DTM</summary>
	internal class clsStateSelectDtm : clsState
	{
		#region private fields
		
		/// <summary>contains a catalogue match list</summary>
		private List<clsCatalogueMatchItem> m_CatMatchItemList = null;

		/// <summary>contains a catalogue match list filtered by full matches</summary>
		private List<clsCatalogueMatchItem> m_FullMatchList = null;

		/// <summary>contains a catalogue match list filtered by none full matches</summary>
		private List<clsCatalogueMatchItem> m_MatchList = null;
		#endregion

		#region construction and initialization

		/// <summary>Initializes a new instance of the <see cref="clsStateSelectDtm" /> class.</summary>
		/// <param name="statemachine">reference to state machine</param>
		public clsStateSelectDtm(clsStateMachine statemachine) : base(enumState.SelectDtm, statemachine)
		{
		}
		#endregion

		#region private methods

		/// <summary>Fills the match list</summary>
		private void FillMatchList()
		{
			// Both lists are rebuilt as new instances on every FullMatchList or MatchList read.
			this.m_FullMatchList = new List<clsCatalogueMatchItem>();
			this.m_MatchList = new List<clsCatalogueMatchItem>();
			
			bool isFullMatch;
			foreach (clsCatalogueMatchItem item in this.MatchCatNodeList)
			{
				// An item is a full match at MatchValue 100 or more, or with complete backward
				// support. Every item lands in exactly one list.
				isFullMatch = item.MatchValue >= 100 || item.SupportLevel == enumSupportLevel.Ident;
				if (isFullMatch)
				{
					this.m_FullMatchList.Add(item);
				}
				else
				{
					this.m_MatchList.Add(item);
				}
			}
		}

		#endregion
		#region publicpverridden methods

		/// <summary>This overridable function is called, when the initialization of the state is called</summary>
		/// <returns>true, if success</returns>
		public override enumInitializeSuccess InitializeState()
		{
			enumInitializeSuccess returnValue = enumInitializeSuccess.Success;
			bool actionPerformed = false;
			// Same shortcut as the search state: with a saved template and a user-chosen device,
			// go straight to DeviceParameter.
			if (this.Model.MyScanTemplate != null && this.Model.UserSelectedDeviceNode != null)
			{
				this.IntermediateState = true;
				this.StateMachine.SetState(enumState.DeviceParameter);
				returnValue = enumInitializeSuccess.SuccessStateChanged;
				actionPerformed = true;
			}

			if (!actionPerformed)
			{
				// do a match if communication scanable
				if (this.Model.CommunicationItem.Scanable)
				{
					int fullMatchCount = 0;
					clsCatalogueMatch match = this.Model.GetCatalogueMatch(true, null, out fullMatchCount);
					if (match != null)
					{
						// The state is marked pass-through only when there is exactly one
						// full match.
						this.IntermediateState = fullMatchCount == 1;
						this.Model.SetSelectedDeviceCatalogMatchItem(new clsCatalogueMatchItem(match));
						this.StateMachine.SetState(enumState.DeviceParameter);
						returnValue = enumInitializeSuccess.SuccessStateChanged;
					}
					else
					{
						// No match leads to the error state and reports Failed.
						this.StateMachine.SetStateError(false, this.Addin.GetText(enumTextItem.ScanEngineNothingFound));
						returnValue = enumInitializeSuccess.Failed;
					}
				}
			}

			return returnValue;
		}

		/// <summary>This overridable function is called, when the language must be set</summary>
		public override void SetLanguage()
		{
			base.SetLanguage();

			if (!this.Model.CommunicationItem.Scanable)
			{
				// Replaces the short info loaded by the base, because the placeholder text needs a
				// scanned device.
				this.ShortInfoText = this.Addin.GetText("State_SelectDtm_NoScanSupport_ShortInfo", "");
			}
			else if (this.Model.SelectedDeviceToplogyNodeItem != null)
			{
				clsTopologyNodeItem device = this.Model.SelectedDeviceToplogyNodeItem;
				// Fills the base text's placeholders with the device information and address.
				this.ShortInfoText = PWUtil.Language.Classes.Language.FillString(this.ShortInfoText, device.DeviceInformationSingleline, device.DeviceAddress);
			}

			// no additional descriptions
		}

		/// <summary>Handles this UI state</summary>
		public override void HandleState()
		{
			enumState nextState = enumState.DeviceParameter;
			this.StateMachine.SetState(nextState);
		}
		#endregion

		#region properties

		/// <summary>
		/// Gets the match list
		/// </summary>
		public List<clsCatalogueMatchItem> MatchCatNodeList
		{
			get
			{
				// Built once and cached. Later changes to the selected device are not picked up.
				if (this.m_CatMatchItemList == null)
				{
					this.m_CatMatchItemList = new List<clsCatalogueMatchItem>();
					if (this.Model.CommunicationItem.Scanable)
					{
						if (this.Model.SelectedDeviceToplogyNodeItem != null)
						{
							SortedList<string, clsCatalogueMatch> tempItemList = new SortedList<string, clsCatalogueMatch>();
							int i = 0;
							foreach (clsCatalogueMatch item in this.Model.SelectedDeviceToplogyNodeItem.MatchList)
							{
								// Key order puts higher matches first, and the index keeps the
								// original order for equal values and makes keys unique. For
								// example, MatchValue 100 at index 0 gives "000_00000_…" and 75 at
								// index 3 gives "025_00003_…". This holds only for MatchValue
								// 0..100 and fewer than 100000 items.
								tempItemList.Add((100 - item.MatchValue).ToString("000") + "_" + (i++).ToString("00000") + "_" + item.CatalogueNode.Name, item);
							}

							foreach (KeyValuePair<string, clsCatalogueMatch> item in tempItemList)
							{
								this.m_CatMatchItemList.Add(new clsCatalogueMatchItem(item.Value));
							}
						}
					}
					else
					{
						// Without scan support every device of the communication item is listed,
						// unranked.
						foreach(clsCatalogueItem item in this.Model.CommunicationItem.DeviceList)
						{
							this.m_CatMatchItemList.Add(new clsCatalogueMatchItem(item.CatalogueNode));
						}
					}
				}

				return this.m_CatMatchItemList;
			}
		}

		/// <summary>
		/// Gets the match list with only the full matches
		/// </summary>
		public List<clsCatalogueMatchItem> FullMatchList
		{
			get
			{
				this.FillMatchList();
				return this.m_FullMatchList;
			}
		}

		/// <summary>
		/// Gets the match list without the full matches
		/// </summary>
		public List<clsCatalogueMatchItem> MatchList
		{
			get
			{
				this.FillMatchList();
				return this.m_MatchList;
			}
		}

		/// <summary>
		/// Gets the type of the user interface for select device state
		/// </summary>
		public override Type UIType
		{
			get
			{
				return typeof(ctrlStateWpfSelectDtm);
			}
		}
		#endregion
	}
}
