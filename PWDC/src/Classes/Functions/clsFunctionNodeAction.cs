#region using...
using PWDC.Classes.States;

using PWID.Classes;
#endregion


namespace PWDC.Classes.Functions
{
    /// <summary>
    /// A function or parameter entry of the project node's menu: shows the node's user interface
    /// for this entry in the wizard.
    /// </summary>
    public class clsFunctionNodeAction : clsFunction
    {
        private QuaneVelMenuItem m_MenuItem;

        public clsFunctionNodeAction(clsState state, clsStateMachine statemachine, QuaneVelMenuItem menuitem)
            : base(state, statemachine, enumFunctionType.UiFunction, menuitem.Caption, (menuitem.Icon != null) ? menuitem.Icon.ToBitmap() : null)
        {
            m_MenuItem = menuitem;
        }


        public QuaneVelMenuItem MenuItem
        {
            get { return m_MenuItem; }
        }


        protected override bool DoFunction()
        {
            return StateMachine.MainUi.ShowDeviceDtmUi(m_MenuItem.UiTyp, m_MenuItem.UiTypInfo);
        }
    }
}
