namespace PWDO_FDT.Classes.Helpers
{
    #region Using Directives

    using System;
    using System.Globalization;
    using System.Collections.Generic;
    using System.Collections.ObjectModel;
    using Microsoft.Win32;
    using PWUtil5;
    using PWID.Classes;
    using PWID.Interfaces;

    #endregion Using Directives

    /// <summary>
    /// Klasse zum Verarbeiten der String-Eigenschaften des Registry-Eintrages DtmBehavior im QuaneVelcore
    /// </summary>
    internal class clsDtmBehavior : clsBase
    {
        #region Consts

        /// <summary>
        /// Konstante für die Speicherung der Einstellungen
        /// </summary>
        private const string CREG_DTMBEHAVIOR = "DtmBehavior\\";

        #endregion Consts

        #region Internal Types

        /// <summary>
        /// Hilfsenum für die gecacheten Ja/Nein-Einstellungen
        /// </summary>
        private enum enumYesNo
        {
            /// <summary>
            /// Nicht initialisiert (wird beim ersten Zugriff initialisiert)
            /// </summary>
            NotInitialized,
            /// <summary>
            /// Ja
            /// </summary>
            Yes,
            /// <summary>
            /// Nein
            /// </summary>
            No,
        }

        /// <summary>
        /// Hilfsenum für die gecacheten Ja/Nein/Dynamisch-Einstellungen
        /// </summary>
        private enum enumYesNoDynamicInt
        {
            /// <summary>
            /// Nicht initialisiert (wird beim ersten Zugriff initialisiert)
            /// </summary>
            NotInitialized,
            /// <summary>
            /// Ja
            /// </summary>
            Yes,
            /// <summary>
            /// Nein
            /// </summary>
            No,
            /// <summary>
            /// Dyamisch
            /// </summary>
            Dynamic,
            /// <summary>
            /// nicht gesetzt
            /// </summary>
            NotSet
        }
        #endregion Internal Types

        #region Variablen

        /// <summary>
        /// Gecasheter Wert für den Registry-Eintrag ClipboardValidateAdd
        /// </summary>
        private enumYesNo m_ClipboardValidateAdd = enumYesNo.NotInitialized;

        /// <summary>
        /// Gecasheter Wert für den Registry-Eintrag FrameCommunication
        /// </summary>
        private enumYesNo m_FrameCommunication = enumYesNo.NotInitialized;

        /// <summary>
        /// Gecasheter Wert für den Registry-Eintrag ChannelInitialVisible
        /// </summary>
        private enumYesNoDynamicInt m_ChannelInitialVisible = enumYesNoDynamicInt.NotInitialized;

        /// <summary>
        /// Gecasheter Wert für den Registry-Eintrag IsGeneric
        /// </summary>
        private enumYesNo m_IsGeneric = enumYesNo.NotInitialized;

        /// <summary>
        /// Gecasheter Wert für den Registry-Eintrag UploadAfterTopologyScanAdd
        /// </summary>
        private enumYesNo m_UploadAfterTopologyScanAdd = enumYesNo.NotInitialized;

        /// <summary>
        /// Gecasheter Wert für den Registry-Eintrag ScanList
        /// </summary>
        private enumYesNo m_ScanList = enumYesNo.NotInitialized;

        /// <summary>
        /// Gecasheter Wert für den Registry-Eintrag PrivateNode, der angibt, ob DTM einen privaten Chann-Kanalnode im Baum bzw. einen öffentlichen Chann-Kanalnode im Baum haben möchte.
        /// </summary>
        private enumYesNo m_PrivateNode = enumYesNo.NotInitialized;

        /// <summary>
        /// Gecasheter Wert für den Registry-Eintrag SupportedScanProtocols
        /// </summary>
        private ReadOnlyCollection<QuaneVelProtocol> m_SupportedScanProtocols;

        /// <summary>
        /// Kennzeichnung, ob das Initialiesiern des Works von SupportedScanProtocols bereits erfolgt ist
        /// </summary>
        private Boolean m_SupportedScanProtocolsInitialized;

        /// <summary>
        /// FdtDeviceInfo-Variable
        /// </summary>
        private String m_FdtDeviceInfo = "";

        /// <summary>
        /// DtmProgId-Variable
        /// </summary>
        private String m_DtmProgId = "";

        /// <summary>
        /// QuaneVel-Eigenschaft LocalMachineRegistryCorePath
        /// </summary>
        private String m_QuaneVelLocalMachineRegistryCorePath = "";

        /// <summary>
        /// QuaneVel-Eigenschaft LocalMachineRegistryPath
        /// </summary>
        private String m_QuaneVelLocalMachineRegistryPath = "";

        #endregion Variablen

        #region .ctor

        /// <summary>
        /// .ctor
        /// </summary>
        /// <param name="dtmprogid">DTM-ProgId</param>
        /// <param name="fdtdeviceinfo">FDTDeviceInfo vom DTMListItem</param>
        /// <param name="quanevel">IQuaneVelSystemInformation-Objekt vom QuaneVel</param>
        public clsDtmBehavior(String dtmprogid, String fdtdeviceinfo, IQuaneVelSystemInformation quanevel)
            : base()
        {
            // Both registry paths are copied once at construction; the cached settings never see
            // later registry changes.
            m_QuaneVelLocalMachineRegistryCorePath = quanevel.LocalMachineRegistryCorePath;
            m_QuaneVelLocalMachineRegistryPath = quanevel.LocalMachineRegistryPath;
            m_FdtDeviceInfo = fdtdeviceinfo;
            m_DtmProgId = dtmprogid;
        } //clsDtmBehavior

        #endregion .ctor

        #region Methoden

        /// <summary>
        /// Lies den DTMBehavior-Eintrag für den DTM
        /// </summary>
        /// <param name="setting">Einstellung</param>
        /// <param name="defvalue">Defaultwert (String.Empty bedeutet, dass der Wert nicht gesetzt wird)</param>
        /// <returns>Gefundener Wert</returns>
        private String GetBehavior(String setting, String defvalue)
        {
            String temp = "";
            Boolean found = false;
            // The core path takes precedence. The general path is read only when the core path has
            // no entry, and if neither has one, defvalue is returned.
            temp = clsRegistry.GetRegValue(Registry.LocalMachine, m_QuaneVelLocalMachineRegistryCorePath + CREG_DTMBEHAVIOR, m_DtmProgId, setting, defvalue, ref found).ToString();
            // Wenn im Core-Pfad kein Eintrag gefunden wurde, dann im allgemeinen QuaneVel-Pfad probieren
            if (!found)
            {
                temp = clsRegistry.GetRegValue(Registry.LocalMachine, m_QuaneVelLocalMachineRegistryPath + CREG_DTMBEHAVIOR, m_DtmProgId, setting, defvalue, ref found).ToString();
            }
            return temp;
        } //GetBehavior

        #endregion Methoden

        #region Properties

        /// <summary>
        /// Eigenschaft, die ausdrückt, ob DTM einen privaten Chann-Kanalnode im Baum bzw. einen öffentlichen Chann-Kanalnode im Baum haben möchte.
        /// </summary>
        public Boolean PrivatNode
        {
            get
            {
                if (enumYesNo.NotInitialized == m_PrivateNode)
                {
                    // Only the text "yes", in any letter case, counts as true. Missing, empty or
                    // any other text gives false, and the result is cached for the life of this
                    // object.
                    if (GetBehavior("PrivateNode", "no").ToLower(CultureInfo.InvariantCulture) == "yes")
                    {
                        m_PrivateNode = enumYesNo.Yes;
                    }
                    else
                    {
                        m_PrivateNode = enumYesNo.No;
                    }
                }

                return (enumYesNo.Yes == m_PrivateNode);
            }
        } //PrivatNode

        /// <summary>
        /// Eigenschaft, die angibt, ob der FDT-DTM nach dem Aufruf der FDT_IDTMTop->TopologyScanAdd-Methode einen Upload ausführt.
        /// Der Default-Wert ist 'no'.
        /// </summary>
        public Boolean UploadAfterTopologyScanAdd
        {
            get
            {
                if (enumYesNo.NotInitialized == m_UploadAfterTopologyScanAdd)
                {
                    if (GetBehavior("UploadAfterTopologyScanAdd", "no").ToLower(CultureInfo.InvariantCulture) == "yes")
                    {
                        m_UploadAfterTopologyScanAdd = enumYesNo.Yes;
                    }
                    else
                    {
                        m_UploadAfterTopologyScanAdd = enumYesNo.No;
                    }
                }

                return (enumYesNo.Yes == m_UploadAfterTopologyScanAdd);
            }
        } //UploadAfterTopologyScanAdd

        /// <summary>
        /// Eigenschaft, die angibt, ob es sich um einen generischen DTM handelt.
        /// Der Default-Wert ist 'no'.
        /// </summary>
        public Boolean IsGeneric
        {
            get
            {
                if (enumYesNo.NotInitialized == m_IsGeneric)
                {
                    if (GetBehavior("IsGeneric", "no").ToLower(CultureInfo.InvariantCulture) == "yes")
                    {
                        m_IsGeneric = enumYesNo.Yes;
                    }
                    else
                    {
                        m_IsGeneric = enumYesNo.No;
                    }
                }

                return (enumYesNo.Yes == m_IsGeneric);
            }
        } //IsGeneric

        /// <summary>
        /// Eigenschaft, die angibt, ob der QuaneVel-Baum via Cut/Paste und Drag/Drop eine erneute Prüfung auszuführen ist (optional). 
        /// Der Default-Wert ist 'no'.
        /// </summary>
        public Boolean ClipboardValidateAdd
        {
            get
            {
                if (enumYesNo.NotInitialized == m_ClipboardValidateAdd)
                {
                    if (GetBehavior("ClipboardValidateAdd", "no").ToLower(CultureInfo.InvariantCulture) == "yes")
                    {
                        m_ClipboardValidateAdd = enumYesNo.Yes;
                    }
                    else
                    {
                        // der Default-Wert ist No
                        m_ClipboardValidateAdd = enumYesNo.No;
                    }
                }

                return (enumYesNo.Yes == m_ClipboardValidateAdd);
            }
        } //ClipboardValidateAdd

        /// <summary>
        /// Eigenschaft, die angibt, ob der QuaneVel-Baum im Dialog der Topologie-Erkennung unterstützt werden soll. 
        /// Der Default-Wert ist 'yes'.
        /// </summary>
        public Boolean ScanList
        {
            get
            {
                if (enumYesNo.NotInitialized == m_ScanList)
                {
                    // Inverted default: only "no" disables the setting, and any other value,
                    // including unknown text, enables it.
                    if (GetBehavior("ScanList", "yes").ToLower(CultureInfo.InvariantCulture) == "no")
                    {
                        m_ScanList = enumYesNo.No;
                    }
                    else
                    {
                        // der Default-Wert ist yes
                        m_ScanList = enumYesNo.Yes;
                    }
                }

                return this.m_ScanList == enumYesNo.Yes;
            }
        } //ScanList

        /// <summary>
        /// Eigenschaft, die angibt, ob der DTM Frame-Kommunikation unterstützt (ggf. erst ab einer Mindest-Version des DTMs)
        /// </summary>
        public Boolean FrameCommunication
        {
            get
            {
                if (enumYesNo.NotInitialized == m_FrameCommunication)
                {
                    if (GetBehavior("FrameCommunication", "no").ToLower(CultureInfo.InvariantCulture) == "yes")
                    {
                        // Mindest-Version des DTMs
                        String minver = null;
                        // An empty or missing minimum version means the setting is enabled without
                        // any version check.
                        minver = GetBehavior("FrameCommunicationMinVersion", "");
                        if (!String.IsNullOrEmpty(minver))
                        {
                            // erst mal auf nicht unterstützt setzen und dann prüfen, ob die Mindest-Version erreicht wird
                            m_FrameCommunication = enumYesNo.No;
                            // erst mal die Version des DTMs bestimmen, dann vergleichen
                            String dtmver = "";

                            if (!String.IsNullOrEmpty(m_FdtDeviceInfo))
                            {
                                clsXml xml = new clsXml();
                                String path = "";
                                xml.XmlStream = m_FdtDeviceInfo;
                                // BtmInfo is preferred when it is present; otherwise the version
                                // is read from DtmInfo.
                                if (xml.GetFirstElement("x:FDT/x:BtmInfo") != null)
                                {
                                    path = "x:FDT/x:BtmInfo/";
                                }
                                else
                                {
                                    path = "x:FDT/x:DtmInfo/";
                                }
                                dtmver = xml.GetInformation(path + "fdt:VersionInformation/version");
                            }

                            // Wenn Version erkannt
                            if (!String.IsNullOrEmpty(dtmver))
                            {
                                Int64 iver = 0;
                                Int64 imin = 0;

                                int fuellen;

                                for (fuellen = 0; fuellen <= 3; fuellen++)
                                {
                                    try
                                    {
                                        iver = (iver * 1000) + Convert.ToInt32(clsStringUtil.NextString(ref dtmver, "."));
                                    }
                                    catch
                                    {
                                        // A part that cannot be parsed, or that is missing because
                                        // there are fewer than four parts, makes the whole version
                                        // unusable.
                                        iver = -1;
                                        break;
                                    }
                                }
                                // Text left over after four parts means more than four parts were
                                // given, so the version is treated as unrecognised.
                                if (!String.IsNullOrEmpty(dtmver))
                                {
                                    iver = -1;
                                }
								
                                // wenn die Version des DTMs erkannt wurde
                                if (iver > 0)
                                {
                                    for (fuellen = 0; fuellen <= 3; fuellen++)
                                    {
                                        try
                                        {
                                            imin = (imin * 1000) + Convert.ToInt32(clsStringUtil.NextString(ref minver, "."));
                                        }
                                        catch
                                        {
                                            imin = -1;
                                            break;
                                        }
                                    }
                                    if (!String.IsNullOrEmpty(minver))
                                    {
                                        imin = -1;
                                    }

                                    // If the minimum version cannot be parsed, the setting stays
                                    // disabled even though FrameCommunication is "yes".
                                    if (imin > 0)
                                    {
                                        if (iver >= imin)
                                        {
                                            m_FrameCommunication = enumYesNo.Yes;
                                        }
                                    }
                                }
                            }
                        } //wenn keine Mindest-Version angegeben ist
                        else
                        {
                            m_FrameCommunication = enumYesNo.Yes;
                        }
                    }
                    else
                    {
                        m_FrameCommunication = enumYesNo.No;
                    }
                }
                return (enumYesNo.Yes == m_FrameCommunication);
            }
        } //FrameCommunication

        /// <summary>
        /// Eigenschaft, die die initiale Sichtbarkeit des Kanalknotens im Baum angibt
        /// (yes, no, dynamic bzw. nicht gesetzt)
        /// </summary>
        public enumYesNoDynamic ChannelInitialVisible
        {
            get
            {
                enumYesNoDynamic ret = enumYesNoDynamic.Yes;
                if (enumYesNoDynamicInt.NotInitialized == m_ChannelInitialVisible)
                {
                    // A missing or empty entry gives NotSet. Any text other than "yes", "dynamic"
                    // or empty counts as No.
                    switch (GetBehavior("ChannelInitialVisible", "").ToLower(CultureInfo.InvariantCulture))
                    {
                        case "yes": m_ChannelInitialVisible = enumYesNoDynamicInt.Yes; break;
                        case "dynamic": m_ChannelInitialVisible = enumYesNoDynamicInt.Dynamic; break;
                        case "": m_ChannelInitialVisible = enumYesNoDynamicInt.NotSet; break;
                        default: m_ChannelInitialVisible = enumYesNoDynamicInt.No; break;
                    }
                }
                // Maps the cached internal state to the public enum; NotInitialized cannot reach
                // this point because it was just resolved above.
                switch (m_ChannelInitialVisible)
                {
                    case enumYesNoDynamicInt.Dynamic: ret = enumYesNoDynamic.Dynamic; break;
                    case enumYesNoDynamicInt.Yes: ret = enumYesNoDynamic.Yes; break;
                    case enumYesNoDynamicInt.NotSet: ret = enumYesNoDynamic.NotSet; break;
                    default: ret = enumYesNoDynamic.No; break;
                }
                return ret;
            }
        } //ChannelInitialVisible

        /// <summary>
        /// Eigenschaft, die die Channelprotokolle angibt, für die der Topologiesan unterstützt wird.
        /// </summary>
        public ReadOnlyCollection<QuaneVelProtocol> SupportedScanProtocols
        {
            get
            {
                if (!m_SupportedScanProtocolsInitialized)
                {
                    // Marked as done before the read, so a null result, meaning no restriction, is
                    // cached as well.
                    m_SupportedScanProtocolsInitialized = true;
                    String list = GetBehavior("SupportedTopologyScanProtocols", "").ToLower(CultureInfo.InvariantCulture);
                    if (list != "")
                    {
                        // Sonderbehandlung 'onlyfirst': leere Liste
                        if (list == "onlyfirst")
                        {
                            // "onlyfirst" is turned into an empty, non-null list, which is kept
                            // apart from the null returned when nothing is configured.
                            m_SupportedScanProtocols = new ReadOnlyCollection<QuaneVelProtocol>(new List<QuaneVelProtocol>());
                        }
                        else // aufgezählte Protokolle (durch ';' getrennt)
                        {
                            List<QuaneVelProtocol> protocols = new List<QuaneVelProtocol>();
                            String[] names = list.Split(new char[] { ';' });
                            foreach (String protocolname in names)
                            {
                                if (protocolname != "")
                                {
                                    // Names are lowercased and used as both Id and name. For
                                    // example "a;;b" gives two protocols, and if every entry is
                                    // empty the result stays null.
                                    protocols.Add(new QuaneVelProtocol(protocolname, protocolname));
                                }
                            }
                            if (protocols.Count != 0)
                            {
                                m_SupportedScanProtocols = protocols.AsReadOnly();
                            }
                        }
                    }
                }
                return m_SupportedScanProtocols;
            }
        } //SupportedScanProtocols

        #endregion Properties

    } //clsDtmBehavior

} //PWDO_FDT.Classes.Helpers
