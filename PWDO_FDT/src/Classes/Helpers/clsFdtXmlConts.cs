using System;

namespace PWDO_FDT.Classes.Helpers
{
    /// <summary>
    /// FDT XML Konstanten
    /// </summary>
    static class clsFdtXmlConts
    {
        /// <summary>
        /// CFDT_ENVIRONMENT_INSTANCE
        /// </summary>
        public const string CFDT_ENVIRONMENT_INSTANCE = "<?xml version=\"1.0\"?>\n" +
            "<FDT xmlns=\"x-schema:DTMEnvironmentSchema.xml\" xmlns:fdtvers=\"x-schema:DTMInformationSchema.xml\"\n" + 
            "xmlns:fdt=\"x-schema:FDTDataTypesSchema.xml\" xmlns:fdtappid=\"x-schema:FDTApplicationIdSchema.xml\"\n" +
            ">" +
            "<FrameVersion>\n" + 
            "<fdtvers:FDTVersion major=\"1\" minor=\"2\" release=\"1\" build=\"0\" />\n" + 
            "</FrameVersion>\n</FDT>";
		
        /// <summary>
        /// CFTD_FUNCID_PLACEHOLDER
        /// </summary>
		public const string CFTD_FUNCID_PLACEHOLDER = "$(FUNCID)";

        /// <summary>
        /// CFDT_FUNCTIONCALL_INSTANCE
        /// </summary>
		public const string CFDT_FUNCTIONCALL_INSTANCE = "<?xml version=\"1.0\"?>\n" +
            "<FDT xmlns=\"x-schema:DTMFunctionCallSchema.xml\" xmlns:func=\"x-schema:DTMFunctionsSchema.xml\"\n" +
            "xmlns:appId=\"x-schema:FDTApplicationIdSchema.xml\" xmlns:ops=\"x-schema:FDTOperationPhaseSchema.xml\"\n" +
            "><FDTFunctionCall func:functionId=\"$(FUNCID)\"/>\n</FDT>";

        /// <summary>
        /// CFDT_SYSTEMGUILABEL_PLACEHOLDER
        /// </summary>
		public const string CFDT_SYSTEMGUILABEL_PLACEHOLDER = "$(SYSTEMGUILABEL)";

        /// <summary>
        /// CFDT_SYSTEMGUILABEL_INSTANCE
        /// </summary>
		public const string CFDT_SYSTEMGUILABEL_INSTANCE = "<?xml version=\"1.0\"?>\n" +
            "<FDT xmlns=\"x-schema:DTMSystemGuiLabelSchema.xml\" xmlns:fdt=\"x-schema:FDTDataTypesSchema.xml\">\n" +
            "<SystemGuiLabel fdt:systemGuiLabel=\"$(SYSTEMGUILABEL)\"/>\n</FDT>";

        /// <summary>
        /// CFDT_VERSIONINFO
        /// </summary>
		public const string CFDT_VERSIONINFO = "fdt:VersionInformation";

        /// <summary>
        /// CFDT_DEVICETYPE
        /// </summary>
		public const string CFDT_DEVICETYPE = "fdt:DtmDeviceType";

        /// <summary>
        /// CFDT_BTM_DEVICETYPE
        /// </summary>
        public const string CFDT_BTM_DEVICETYPE = "btm:BtmBlockType";

        /// <summary>
        /// CFDT_DEVICETYPE_INFORMATION
        /// </summary>
        public const string CFDT_DEVICETYPE_INFORMATION = "deviceTypeInformation";

        /// <summary>
        /// CFDT_DEVICETYPE_CLASSIFICATION
        /// </summary>
        public const string CFDT_DEVICETYPE_CLASSIFICATION = "classificationId";

		/// <summary>
		/// CFDT_VERSIONINFO_VENDOR
		/// </summary>
		public const string CFDT_VERSIONINFO_VENDOR = CFDT_VERSIONINFO + "/vendor";

		/// <summary>
		/// CFDT_VERSIONINFO_DEVICE
		/// </summary>
		public const string CFDT_VERSIONINFO_DEVICE = CFDT_VERSIONINFO + "/name";

		/// <summary>
		/// CFDT_VERSIONINFO_VERSION
		/// </summary>
		public const string CFDT_VERSIONINFO_VERSION = CFDT_VERSIONINFO + "/version";

		/// <summary>
		/// CFDT_VERSIONINFO_DATE
		/// </summary>
		public const string CFDT_VERSIONINFO_DATE = CFDT_VERSIONINFO + "/date";

        /// <summary>
        /// CFDT_DEVICES
        /// </summary>
        public const string CFDT_DEVICES = "x:FDT/x:DtmInfo/x:DtmDeviceTypes";

        /// <summary>
        /// CFDT_BTM_DEVICES
        /// </summary>
        public const string CFDT_BTM_DEVICES = "x:FDT/x:BtmInfo/x:BtmBlockTypes";

        /// <summary>
        /// CFDT_MAIN_INFO
        /// </summary>
        public const string CFDT_MAIN_INFO = "x:FDT/x:DtmInfo";

        /// <summary>
        /// CFDT_BTM_MAIN_INFO
        /// </summary>
        public const string CFDT_BTM_MAIN_INFO = "x:FDT/x:BtmInfo";

        /// <summary>
        /// CFDT_FUNCTION
        /// </summary>
        public const string CFDT_FUNCTION = "Function";

        /// <summary>
        /// CFDT_FUNCTIONS
        /// </summary>
        public const string CFDT_FUNCTIONS = "x:FDT/x:Functions";

        /// <summary>
        /// CFDT_FUNCTIONNAME
        /// </summary>
        public const string CFDT_FUNCTIONNAME = "fdt:name";

        /// <summary>
        /// CFDT_APPID
        /// </summary>
        public const string CFDT_APPID = "appId:ApplicationId";

        /// <summary>
        /// CFDT_DEFAULTFUNCTION
        /// </summary>
        public const string CFDT_DEFAULTFUNCTION = "x:FDT/defaultFunctionId";
	}
}
