/*
 * Scores how well one catalogue entry fits a planned device by comparing a plan's semantic ID list
 * against the list held here. The constructors fill that list from a scan, either a
 * DeviceIdentInfo or a DeviceIdentification XML element, and set the support level.
 * CalculateMatchValue then adds a base score chosen by support level to up to 50 points from
 * weighted ID comparisons made by the SemanticIdMatch helpers. MatchValue keeps the last result,
 * and MatchCalcStr keeps a readable breakdown of it.
 */
using System.Collections.Generic;
using System.Linq;
using PWBaseAddin.BaseClasses;

namespace PWBaseAddin.TopologyScan.Classes
{
    public class clsCatalogueMatch : clsPWBaseClass
    {
        #region private consts
        /// <summary>
        /// Semantic ID names looked up by string in both lists; CalculateMatchValue weighs them 4,
        /// 8, 6, 2 and 2.
        /// </summary>
        private const string ID_BUSPROTOCOLVERSION = "IdBusProtocolVersion";
        private const string ID_MANUFACTURER = "IdManufacturer";
        private const string ID_TYPEID = "IdTypeID";
        private const string ID_SOFTWAREREVISION = "IdSoftwareRevision";
        private const string ID_HARDWAREREVISION = "IdHardwareRevision";
        #endregion
        #region private vars
        private PWID.Interfaces.IQuaneVelCatalogueNode m_CatalogueNode = null;
        private clsSemanticIdList m_SemanticIdList = null;
        /// <summary>
        /// Defaults to Specific, which the scan constructor keeps when neither source sets a level.
        /// </summary>
        private enumSupportLevel m_SupportLevel = enumSupportLevel.Specific;
        private int m_MatchValue = 0;
        private string m_MatchCalcStr = "";
        #endregion
        #region constructor/destructor
        /// <summary>
        /// Copies the node and support level and shares the same semantic ID list object; the match
        /// value starts at 0 and the breakdown string starts empty.
        /// </summary>
        public clsCatalogueMatch(clsCatalogueMatch src)
        {
            this.m_CatalogueNode = src.CatalogueNode;
            this.m_SemanticIdList = src.m_SemanticIdList;
            this.m_SupportLevel = src.SupportLevel;
            this.m_MatchValue = 0;
        }
        public clsCatalogueMatch(PWID.Interfaces.IQuaneVelCatalogueNode catnode, clsSemanticIdList semanticidlist, enumSupportLevel supportlevel)
        {
            this.m_CatalogueNode = catnode;
            this.m_SemanticIdList = semanticidlist;
            this.m_SupportLevel = supportlevel;
            this.m_MatchValue = 0;
        }
        /// <summary>
        /// cretes semantic ids from protocol library and values from scan
        /// </summary>
        public clsCatalogueMatch(PWID.Interfaces.IQuaneVelCatalogueNode catnode, PWID.Classes.QuaneVelProtocol protocol, System.Xml.XmlElement identelement, Fdt.Dtm.DeviceIdentInfo identinfo, enumSupportLevel supportlevel)
            :this(catnode, protocol, identelement, identinfo)
        {
            // Applied after the chained constructor, so it replaces both the scanned level and the
            // Generic downgrade made there.
            this.m_SupportLevel = supportlevel;
        }
        /// <summary>
        /// cretes semantic ids from protocol library and values from scan
        /// </summary>
        public clsCatalogueMatch(PWID.Interfaces.IQuaneVelCatalogueNode catnode, PWID.Classes.QuaneVelProtocol protocol, System.Xml.XmlElement identelement, Fdt.Dtm.DeviceIdentInfo identinfo)
        {
            this.m_CatalogueNode = catnode;
            PWUtil5.clsXml xml = new PWUtil5.clsXml();
            this.m_SemanticIdList = new clsSemanticIdList(protocol);
            // DeviceIdentInfo takes precedence, and the XML element is only read when identinfo is
            // null. An unlisted support level leaves the default Specific.
            if(identinfo != null)
            {
                switch(identinfo.SupportLevel)
                {
                    case Fdt.Dtm.DeviceSupportLevel.GenericSupport:
                        this.m_SupportLevel = enumSupportLevel.Generic;
                        break;
                    case Fdt.Dtm.DeviceSupportLevel.ProfileSupport:
                        this.m_SupportLevel = enumSupportLevel.Profile;
                        break;
                    case Fdt.Dtm.DeviceSupportLevel.BlockSpecificProfileSupport:
                        this.m_SupportLevel = enumSupportLevel.BlockSpecificProfile;
                        break;
                    case Fdt.Dtm.DeviceSupportLevel.SpecificSupport:
                        this.m_SupportLevel = enumSupportLevel.Specific;
                        break;
                    case Fdt.Dtm.DeviceSupportLevel.IdentSupport:
                        this.m_SupportLevel = enumSupportLevel.Ident;
                        break;
                }
                this.m_SemanticIdList.FillByScanIdentification(identinfo);
            }
            else if(identelement != null)
            {
                System.Xml.XmlElement devidentelement = identelement;

                // Only an element whose local name is DeviceIdentification is used; otherwise no
                // scan values are filled in.
                if (devidentelement != null && devidentelement.LocalName == "DeviceIdentification")
                {
                    if (devidentelement.HasAttribute("ident:idDTMSupportLevel"))
                    {
                        switch (devidentelement.Attributes["ident:idDTMSupportLevel"].Value)
                        {
                            case "genericSupport":
                                this.m_SupportLevel = enumSupportLevel.Generic;
                                break;
                            case "profileSupport":
                                this.m_SupportLevel = enumSupportLevel.Profile;
                                break;
                            case "blockspecificProfileSupport":
                                this.m_SupportLevel = enumSupportLevel.BlockSpecificProfile;
                                break;
                            case "specificSupport":
                                this.m_SupportLevel = enumSupportLevel.Specific;
                                break;
                            case "identSupport":
                                this.m_SupportLevel = enumSupportLevel.Ident;
                                break;
                        }
                    }
                    m_SemanticIdList.FillByScanIdentification(devidentelement, true);
                }
            }
            // A Specific entry whose catalogue node supports the acquisition use case is scored as
            // Generic. Its TypeID and Manufacturer values are emptied and given the match-all
            // pattern .*.
            if(this.m_SupportLevel == enumSupportLevel.Specific && this.m_CatalogueNode.UseCaseSupported(PWID.Enumerations.QuaneVelEnumDeviceUseCase.Aquisition))
            {
                //no valid values by genericsupport for idtypeid & idManufacturer
                clsSemanticId id = null;
                
                this.m_SupportLevel = enumSupportLevel.Generic;
                id = this.m_SemanticIdList.GetItem(ID_TYPEID);
                if (id != null)
                {
                    id.SetValue("");
                    id.SetValueRegExpr(new List<string>(new string[]{ ".*" }), "");
                }
                id = this.m_SemanticIdList.GetItem(ID_MANUFACTURER);
                if (id != null)
                {
                    id.SetValue("");
                    id.SetValueRegExpr(new List<string>(new string[] { ".*" }), "");
                }
            }
            // protocol and catnode are dereferenced unconditionally, so both must be non-null.
            this.m_SemanticIdList.SetData(enumSemanticId.Protocol, protocol.Name);
            this.m_SemanticIdList.SetData(enumSemanticId.DTMName, catnode.Name);
            this.m_SemanticIdList.SetData(enumSemanticId.DTMVendor, catnode.Vendor);
            this.m_SemanticIdList.SetData(enumSemanticId.DTMDescription, catnode.Description);
            this.m_SemanticIdList.SetData(enumSemanticId.DTMVersion, catnode.DeviceTypeVersion + " / " + catnode.DeviceTypeVersionDate); 
        }
        /// <summary>
        /// Only the catalogue node reference is dropped; the semantic ID list, which a copy may
        /// share, is left as it is.
        /// </summary>
        protected override bool Dispose(bool disposing)
        {
            this.m_CatalogueNode = null;
            return base.Dispose(disposing);
        }
        #endregion
        /// <summary>
        /// True when every plan ID flagged with IdValuesFlag matches, and also when none is
        /// flagged; the loop stops at the first failure.
        /// </summary>
        private bool SemanticIdValuesMatch(clsSemanticIdList list)
        {
            bool f = true;

            foreach (clsSemanticId id in list.List)
            {
                if (id.IdValuesFlag)
                {
                    if (!SemanticIdMatch(list, id.SemanticName))
                    {
                        f = false;
                        break;
                    }
                }
            }
            return f;
        }
        /// <summary>
        /// A plan ID that is absent or marked not applicable imposes no condition and gives true.
        /// Otherwise the scanned ID must exist, be applicable and Compare as Match.
        /// </summary>
        private bool SemanticIdMatch(clsSemanticIdList list, string idname)
        {
            bool f = true;
            clsSemanticId planid = list.GetItem(idname);

            if (planid != null && !planid.NotAppliccable)
            {
                clsSemanticId scanid = this.m_SemanticIdList.GetItem(idname);
                if (scanid != null)
                {
                    if (scanid.NotAppliccable)
                    {
                        f = false;
                    }
                    else if (planid.Compare(scanid) != enumSemanticMatch.Match)
                    {
                        f = false;
                    }
                }
                else
                {
                    f = false;
                }
            }
            return f;
        }
        /// <summary>
        /// Scores all IdValuesFlag IDs as one group worth semanticincrement, checking each with
        /// weight 2 against the throwaway counter d. The first 0 (plan ID not applicable, or no
        /// usable scanned ID) gives 0, and the first mismatch gives -semanticincrement/2. With
        /// increment 2, all matching gives 2 and one mismatch gives -1. The group adds to
        /// semanticcount only if a flagged ID exists; with none it returns 0.
        /// </summary>
        private int SemanticIdValuesMatchValue(clsSemanticIdList list, int semanticincrement, ref int semanticcount, out bool scanavailable)
        {
            int i = semanticincrement;
            int d = 0;
            int idmatch = 0;
            bool startscanavailable = false;

            scanavailable = false;
            foreach (clsSemanticId id in list.List)
            {
                if (id.IdValuesFlag)
                {
                    scanavailable = true;
                    idmatch = this.SemanticIdMatchValue(list, id.SemanticName, 2, ref d, out startscanavailable);
                    if (idmatch == 0)
                    {
                        i = 0;
                        break;
                    }
                    else if (idmatch == -1)
                    {
                        i = - semanticincrement / 2;
                        break;
                    }
                }
            }
            if (scanavailable)
            {
                semanticcount = semanticcount + semanticincrement;
            }
            else
            {
                i = 0;
            }
            return i;
        }
        /// <summary>
        /// Scores one ID. When the plan ID applies, semanticincrement is added to the denominator
        /// semanticcount and scanavailable is true, even if the scanned ID is missing. A match
        /// returns +semanticincrement, and a mismatch returns -semanticincrement/2 with integer
        /// division (8 gives -4, 2 gives -1). A missing or not applicable scanned ID returns 0.
        /// </summary>
        private int SemanticIdMatchValue(clsSemanticIdList list, string idname, int semanticincrement, ref int semanticcount, out bool scanavailable)
        {
            int i = 0;
            clsSemanticId planid = list.GetItem(idname);

            if (planid != null && !planid.NotAppliccable)
            {
                clsSemanticId scanid = this.m_SemanticIdList.GetItem(idname);
                semanticcount = semanticcount + semanticincrement;
                scanavailable = true;
                if (scanid != null)
                {
                    if (scanid.NotAppliccable)
                    {
                        scanid = null;
                    }
                    else if (planid.Compare(scanid) == enumSemanticMatch.Match)
                    {
                        i = semanticincrement ;
                    }
                    else
                    {
                        i = - semanticincrement / 2;
                    }
                }
            }
            else
            {
                scanavailable = false;
            }
            return i;
        }
        #region public properties
        public PWID.Interfaces.IQuaneVelCatalogueNode CatalogueNode
        {
            get { return this.m_CatalogueNode; }
        }
        public clsSemanticIdList SemanticIdList
        {
            get { return this.m_SemanticIdList; }
        }
        public enumSupportLevel SupportLevel
        {
            get { return this.m_SupportLevel; }
        }
        /// <summary>
        /// UserAdded gets a spaced label; every other level uses the enum member name.
        /// </summary>
        public string SupportLevelString
        {
            get
            {
                string str = "";

                switch (this.m_SupportLevel)
                {
                    case enumSupportLevel.UserAdded:
                        str = "User added";
                        break;
                    default:
                        str = this.m_SupportLevel.ToString();
                        break;
                }
                return str;
            }
        }
        public int MatchValue
        {
            get { return this.m_MatchValue; }
        }
        public string MatchCalcStr
        {
            get { return this.m_MatchCalcStr; }
        }
        #endregion
        #region public methods
        /// <summary>
        /// Returns and stores the score from the support-level base plus the weighted ID part;
        /// MatchCalcStr is rebuilt on each call.
        /// </summary>
        public int CalculateMatchValue(clsSemanticIdList idlist)
        {
            int i = 0;
            int mi = 0;
            int[] m = new int[6];
            int[] mmi = new int[6];
            string[] n = new string[6];
            bool[] scanavailable = new bool[6];

            this.m_MatchValue = 0;
            this.m_MatchCalcStr = "Nothing(0%/0%)";
            // Base part: Generic always gets 20. Profile gets 30 and BlockSpecificProfile 40 when
            // all flagged values match. Specific gets 50 when Manufacturer and TypeID match, and
            // Ident gets 50 when Manufacturer matches. Any other level stays 0 with
            // Nothing(0%/0%).
            switch (this.m_SupportLevel)
            {
                case enumSupportLevel.Generic:
                    this.m_MatchCalcStr = "Generic";
                    this.m_MatchValue = 20;
                    this.m_MatchCalcStr = this.m_MatchCalcStr + "(20%/20%)";
                    break;
                case enumSupportLevel.Profile:
                    this.m_MatchCalcStr = "Profile";
                    if (this.SemanticIdValuesMatch(idlist))
                    {
                        this.m_MatchValue = 30;
                        this.m_MatchCalcStr = this.m_MatchCalcStr + "(30%/30%)";
                    }
                    else
                    {
                        this.m_MatchCalcStr = this.m_MatchCalcStr + "(0%/30%)";
                    }
                    break;
                case enumSupportLevel.BlockSpecificProfile:
                    this.m_MatchCalcStr = "BLProfile";
                    if (this.SemanticIdValuesMatch(idlist))
                    {
                        this.m_MatchValue = 40;
                        this.m_MatchCalcStr = this.m_MatchCalcStr + "(40%/40%)";
                    }
                    else
                    {
                        this.m_MatchCalcStr = this.m_MatchCalcStr + "(0%/40%)";
                    }
                    break;
                case enumSupportLevel.Specific:
                    //IdManufacturer / IdTypeID
                    this.m_MatchCalcStr = "Specific";
                    if (SemanticIdMatch(idlist, ID_MANUFACTURER))
                    {
                        if (SemanticIdMatch(idlist, ID_TYPEID))
                        {
                            this.m_MatchValue = 50;
                            this.m_MatchCalcStr = this.m_MatchCalcStr + "(50%/50%)";
                        }
                        else
                        {
                            this.m_MatchCalcStr = this.m_MatchCalcStr + "(0%/50%)";
                        }
                    }
                    else
                    {
                        this.m_MatchCalcStr = this.m_MatchCalcStr + "(0%/50%)";
                    }
                    break;
                case enumSupportLevel.Ident:
                    this.m_MatchCalcStr = "Ident";
                    if (SemanticIdMatch(idlist, ID_MANUFACTURER))
                    {
                        this.m_MatchValue = 50;
                        this.m_MatchCalcStr = this.m_MatchCalcStr + "(50%/50%)";
                    }
                    else
                    {
                        this.m_MatchCalcStr = this.m_MatchCalcStr + "(0%/50%)";
                    }
                    break;
            }

            // The slot weights total 24. The last slot has no name and scores the IdValues group
            // instead of a single ID. mi collects the weights of the slots whose plan ID applies
            // and serves as the denominator.
            i = 0;
            n[0] = ID_BUSPROTOCOLVERSION;
            mmi[0] = 4;
            n[1] = ID_MANUFACTURER;
            mmi[1] = 8;
            n[2] = ID_TYPEID;
            mmi[2] = 6;
            n[3] = ID_SOFTWAREREVISION;
            mmi[3] = 2;
            n[4] = ID_HARDWAREREVISION;
            mmi[4] = 2;
            n[5] = "";
            mmi[5] = 2;
            for (int j = 0; j < 6; j++)
            {
                if (n[j] != "")
                {
                    m[j] = SemanticIdMatchValue(idlist, n[j], mmi[j], ref mi, out scanavailable[j]);
                }
                else
                {
                    m[j] = SemanticIdValuesMatchValue(idlist, mmi[j], ref mi, out scanavailable[j]);
                }
                i = i + m[j];
            }

            // Each applicable slot appends its earned and possible share of 50 points. Example:
            // Specific base 50, all six slots applicable (mi 24), with BusProtocolVersion 4,
            // Manufacturer 8, TypeID 6 and IdValues 2 matching, SoftwareRevision mismatching (-1)
            // and HardwareRevision unscanned (0). Then i = 19, and 19/24*50 = 39.58 truncates to
            // 39, for a total of 89.
            if (mi > 0)
            {
                for (int j = 0; j < 6; j++)
                {
                    if (scanavailable[j])
                    {
                        switch(j)
                        {
                            case 0:
                                this.m_MatchCalcStr = this.m_MatchCalcStr + " + IdBusProtocolVersion";
                                break;
                            case 1:
                                this.m_MatchCalcStr = this.m_MatchCalcStr + " + IdManufacturer";
                                break;
                            case 2:
                                this.m_MatchCalcStr = this.m_MatchCalcStr + " + IdTypeID";
                                break;
                            case 3:
                                this.m_MatchCalcStr = this.m_MatchCalcStr + " + IdSoftwareRevision";
                                break;
                            case 4:
                                this.m_MatchCalcStr = this.m_MatchCalcStr + " + IdHardwareRevision";
                                break;
                            case 5:
                                this.m_MatchCalcStr = this.m_MatchCalcStr + " + IdValues";
                                break;
                        }
                        this.m_MatchCalcStr = this.m_MatchCalcStr + "(" + ((float)(m[j]) / ((float)(mi)) * 50).ToString("0.0") + "%/" + ((float)(mmi[j]) / ((float)mi) * 50).ToString("0.0") + "%)";
                    }
                }
                // The int cast truncates toward zero, and mismatches can make i negative, lowering
                // the total below the base.
                this.m_MatchValue = this.m_MatchValue + (int)((float)(i) / ((float)mi) * 50);
            }
            else
            {
                // With no applicable slot the score is 0, which also discards the base part set by
                // the support-level switch.
                this.m_MatchValue = 0;
            }
            return this.m_MatchValue;
        }
        #endregion
    }
}
