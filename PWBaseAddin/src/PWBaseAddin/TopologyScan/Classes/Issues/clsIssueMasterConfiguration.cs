/*
 * Issue that, once set to Changed, writes its chosen master configuration onto the owning node;
 * the choice starts as Issue.
 */
namespace PWBaseAddin.TopologyScan.Classes.Issues
{
    public class clsIssueMasterConfiguration : clsIssueBase
    {
        PWBaseAddin.TopologyScan.Interfaces.enumMasterConfiguration m_MasterConfiguration = PWBaseAddin.TopologyScan.Interfaces.enumMasterConfiguration.Issue;

        public clsIssueMasterConfiguration(clsTopologyNode node)
            : base(enumIssueType.MasterConfiguration, node.Addin, node)
        {
        }

        /// <summary>
        /// The MasterConfiguration setter only stores the value, so it must be assigned before
        /// State becomes Changed for the node to receive it.
        /// </summary>
        protected override void OnStateChange()
        {
            base.OnStateChange();
            if (State == enumIssueState.Changed)
            {
                if (Node != null)
                    Node.MasterConfiguration = this.MasterConfiguration;
            }
        }

        public PWBaseAddin.TopologyScan.Interfaces.enumMasterConfiguration MasterConfiguration
        {
            get
            {
                return m_MasterConfiguration;
            }
            set
            {
                m_MasterConfiguration = value;
            }
        }


    }

}
