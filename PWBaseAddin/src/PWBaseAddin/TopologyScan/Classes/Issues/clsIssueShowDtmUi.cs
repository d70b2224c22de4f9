/*
 * Issue asking for a DTM user interface to be shown for a node. It records the descriptor of the
 * UI source, the UI type and extra type info, all fixed at construction and exposed read-only. Its
 * Title falls back to the enum name, because the base switch has no ShowDtmUi case.
 */
namespace PWBaseAddin.TopologyScan.Classes.Issues
{
    public class clsIssueShowDtmUi : clsIssueBase
    {
        private PWID.Enumerations.QuaneVelEnumUserinterfaceType m_UiTyp;
        private PWID.Interfaces.IQuaneVelDescriptor m_UiSource;
        private string m_UiTypInfo = "";
        public clsIssueShowDtmUi(clsTopologyNode node, PWID.Interfaces.IQuaneVelDescriptor uisource, PWID.Enumerations.QuaneVelEnumUserinterfaceType uityp, string uitypinfo)
            : base(enumIssueType.ShowDtmUi,node.Addin,node)
        {
            m_UiSource = uisource;
            m_UiTyp = uityp;
            m_UiTypInfo = uitypinfo;
        }

        /// <summary>
        /// Only the base disposal runs here.
        /// </summary>
        protected override bool Dispose(bool disposing)
        {
            return base.Dispose(disposing);
        }


        public PWID.Enumerations.QuaneVelEnumUserinterfaceType UiTyp
        {
            get
            {
                return m_UiTyp;
            }
        }

        public string UiTypInfo
        {
            get
            {
                return m_UiTypInfo;
            }
        }

        public PWID.Interfaces.IQuaneVelDescriptor UiSource
        {
            get
            {
                return m_UiSource;
            }
        }


    }

}
