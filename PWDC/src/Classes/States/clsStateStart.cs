/*
 * Entry state of the flow. A loaded scan template skips communication selection and goes straight
 * to CommunicationParameter; otherwise SelectCommunication comes next.
 */
namespace PWDC.Classes.States
{
		internal class clsStateStart : clsState
		{
				#region constructor

				public clsStateStart( clsStateMachine statemachine )
						: base( enumState.Start, statemachine )
				{
				}

				#endregion constructor

				public override System.Type UIType
				{
						get
						{
								return typeof(Controls.States.ctrlStateWpfStart);
						}
				}

				public override void HandleState()
				{                                    
						enumState nextState = ( Model.MyScanTemplate != null ) ? enumState.CommunicationParameter :
						                      enumState.SelectCommunication;
						StateMachine.SetState( nextState );
				}
		}
}
