/*
 * Drives the step where communication parameters are edited, or skips that step when nothing needs
 * editing. InitializeState checks whether the step can be skipped. If it can, it switches at once
 * to Search for a scannable communication item or to SelectDtm otherwise, and reports
 * SuccessStateChanged. Otherwise the WPF control is shown, and its "Continue search" action hands
 * this state back through SetNextState. HandleState saves an autosave template before moving on.
 * LeaveState closes the control.
 */
using PWDC.Classes.Actions;

namespace PWDC.Classes.States
{
		internal class clsStateCommunicationParameter : clsState
		{
				#region constructor

				public clsStateCommunicationParameter( clsStateMachine statemachine )
						: base( enumState.CommunicationParameter, statemachine )
				{
						PersistentDataChange = true;
						AddAction(new clsAction(statemachine, "btContinueSearch", "Continue search", null, delegate()
						{
								statemachine.SetNextState(this);
						}));
				}

				#endregion constructor

				public override System.Type UIType
				{
						get
						{
								return typeof(Controls.States.ctrlStateWpfCommunicationParameter);
						}
				}

				public override enumInitializeSuccess InitializeState()
				{
						enumInitializeSuccess success = enumInitializeSuccess.Success;

						SetProjectNodeFunctionList(Model.CommunicationProjectNode, false);

						// A loaded scan template always skips the editing step. The Scanable flag
						// alone then chooses between Search and SelectDtm.
						if (Model.MyScanTemplate != null)
						{
								IntermediateState = true;
								if (Model.CommunicationItem.Scanable)
								{
										StateMachine.SetState(enumState.Search);
										success = enumInitializeSuccess.SuccessStateChanged;
								}
								else
								{
										StateMachine.SetState(enumState.SelectDtm);
										success = enumInitializeSuccess.SuccessStateChanged;
								}
						}
						else if (Model.CommunicationItem.PWDCInfo.ReadyToUse || !clsModel.HasEditUi(StateMachine.Addin, Model.CommunicationProjectNode))
						{
								// This branch covers a communication item that is already marked
								// ready to use, or a project node with no edit UI. The target is
								// the same as with a scan template.
								IntermediateState = true;

								StateMachine.SetState(Model.CommunicationItem.Scanable ? enumState.Search : enumState.SelectDtm);
								success = enumInitializeSuccess.SuccessStateChanged;
						}

						return success;
				}

				public override bool LeaveState()
				{
						return StateMachine.MainUi.CloseControl(State);
				}

				public override void HandleState()
				{
						// A node the user has picked wins over the Scanable check. For example, a
						// non-scannable item with a user-selected device goes to DeviceParameter,
						// not SelectDtm.
						enumState nextState = enumState.Search;
						if (Model.UserSelectedDeviceNode != null)
						{
								nextState = enumState.DeviceParameter;
						}
						else if (!Model.CommunicationItem.Scanable)
						{
								nextState = enumState.SelectDtm;
						}

						// The template is written before SetState, so it holds the communication
						// settings as they are when this state is left.
						Model.MyScansCreateAutosaveTemplate(Data.DataFile.enumTemplateSaveMode.Communication);
						StateMachine.SetState(nextState);
				}

				public override void SetLanguage()
				{
						base.SetLanguage();

						// The function list for the communication node is rebuilt after the base
						// class has applied the language.
						SetProjectNodeFunctionList(Model.CommunicationProjectNode, false);
				}
		}
}
