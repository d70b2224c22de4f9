/*
 * Converts FDT data in two ways: Deserialize and Serialize carry objects to and from XML text with
 * DataContractSerializer, and three mapping methods translate between the program's user-interface
 * enum and the FDT ApplicationId. The ApplicationId can be given either as the enum or as a text
 * name with or without an "fdt" prefix. The methods are static and share no state. The same 15
 * pairs appear in each mapping, so the enum forms round-trip. Values outside those pairs give null
 * when going to ApplicationId and UIT_GetParameter when coming back.
 */
using Microsoft.Win32;
using PWID.Enumerations;
using PWID.Interfaces;
using PWUtil5;
using System;
using System.Linq;
using System.Text;
using System.Runtime.Serialization;
using System.Xml;
using System.IO;
using System.Globalization;
using System.Dynamic;
using Fdt;
using OEMFDTContainer.Runtime;


namespace PWDO_FDT.Classes.Helpers
{
    /// <summary>
    /// Various Helper function for working with FDT data
    /// </summary>
    internal static class clsFdtHelpers
    {
        /// <summary>
        /// Returns null when ReadObject throws, since the exception is swallowed, and also when the
        /// read object is not a T, through the as cast.
        /// </summary>
        public static T Deserialize<T>(string xml) where T : class
        {
            T obj;
            obj = null;
            Type objtype = typeof(T);

            // A null xml throws from the StringReader constructor, outside the try, so only read
            // errors are turned into null.
            using (StringReader streamreader = new StringReader(xml))
            {
                using (XmlReader reader = XmlReader.Create(streamreader))
                {
                    var serializer = new DataContractSerializer(objtype);
                    try
                    {
                        obj = serializer.ReadObject(reader) as T;
                    }
                    catch 
                    {
                    }
                }
            }
            
            return obj;
        }

        /// <summary>
        /// Serializes an object
        /// </summary>
        /// <param name="obj"></param>
        /// <returns></returns>
        public static string Serialize(object obj)
        {
            StringBuilder sb = new StringBuilder();
            // Uses the runtime type, so a derived object is written with its own contract; a null
            // obj throws here.
            Type objtype = obj.GetType();
            var serializer = new DataContractSerializer(objtype);
            // The invariant culture keeps any culture-formatted text the writer produces the same
            // on every machine.
            using (StringWriter streamWriter = new StringWriter(sb, CultureInfo.InvariantCulture))
            {
                using (XmlWriter xmlTextWriter = XmlWriter.Create(streamWriter))
                {
                    if (xmlTextWriter != null)
                    {
                        serializer.WriteObject(xmlTextWriter, obj);
                    }
                }
            }
            // The text comes through a StringWriter with default XmlWriter settings, so any XML
            // declaration written names UTF-16.
            return sb.ToString();
        }

        /// <summary>
        /// Get fdt userinterface type by pwtype
        /// </summary>
        /// <param name="pwtyp"></param>
        /// <returns></returns>
        public static ApplicationId? GetFdtUserinterfaceType(QuaneVelEnumUserinterfaceType pwtyp)
        {
            // Stays null for any enum value without a case below, so callers must check HasValue
            // before use.
            ApplicationId? ret = null;

            // Example: UIT_GetParameter2 gives OnlineParameterize, and
            // GetUserInterfaceType(OnlineParameterize) turns it back into UIT_GetParameter2.
            switch (pwtyp)
            {
                case QuaneVelEnumUserinterfaceType.UIT_GetPsaConnectScreen:
                    ret = ApplicationId.AdjustSetValue;
                    break;

                case QuaneVelEnumUserinterfaceType.UIT_GetAssetManagementScreen:
                    ret = ApplicationId.AssetManagement;
                    break;

                case QuaneVelEnumUserinterfaceType.UIT_GetAuditTrailScreen:
                    ret = ApplicationId.AuditTrail;
                    break;

                case QuaneVelEnumUserinterfaceType.UIT_GetCalibrationScreen:
                    ret = ApplicationId.Calibration;
                    break;

                case QuaneVelEnumUserinterfaceType.UIT_GetConfig:
                    ret = ApplicationId.Configuration;
                    break;

                case QuaneVelEnumUserinterfaceType.UIT_GetPsaDiagnosticScreen:
                    ret = ApplicationId.Diagnosis;
                    break;

                case QuaneVelEnumUserinterfaceType.UIT_GetPsaForce:
                    ret = ApplicationId.Force;
                    break;

                case QuaneVelEnumUserinterfaceType.UIT_GetMonitorIdentificationScreen:
                    ret = ApplicationId.Identify;
                    break;

                case QuaneVelEnumUserinterfaceType.UIT_GetMainTaskScreen:
                    ret = ApplicationId.MainOperation;
                    break;

                case QuaneVelEnumUserinterfaceType.UIT_GetNetworkManagementScreen:
                    ret = ApplicationId.NetworkManagement;
                    break;

                case QuaneVelEnumUserinterfaceType.UIT_GetPsaObserve:
                    ret = ApplicationId.Observe;
                    break;

                case QuaneVelEnumUserinterfaceType.UIT_GetOfflineCompareScreen:
                    ret = ApplicationId.OfflineCompare;
                    break;

                case QuaneVelEnumUserinterfaceType.UIT_GetParameter:
                    ret = ApplicationId.OfflineParameterize;
                    break;

                case QuaneVelEnumUserinterfaceType.UIT_GetOnlineCompareScreen:
                    ret = ApplicationId.OnlineCompare;
                    break;

                case QuaneVelEnumUserinterfaceType.UIT_GetParameter2:
                    ret = ApplicationId.OnlineParameterize;
                    break;
            }
            return ret;
        }


        /// <summary>
        /// Get PW-type from fdt userinterface
        /// </summary>
        /// <param name="appid"></param>
        /// <returns></returns>
        public static QuaneVelEnumUserinterfaceType GetUserInterfaceType(ApplicationId? appid)
        {
            // UIT_GetParameter is both the OfflineParameterize result and the fallback, so a null
            // or unmatched id cannot be told apart from OfflineParameterize.
            QuaneVelEnumUserinterfaceType ret = QuaneVelEnumUserinterfaceType.UIT_GetParameter;
            if (!appid.HasValue)
            {
                return ret;
            }
            // Each case reverses one case of GetFdtUserinterfaceType; an ApplicationId value
            // without a case keeps the UIT_GetParameter default.
            switch (appid.Value)
            {
                case ApplicationId.AdjustSetValue:
                    ret = QuaneVelEnumUserinterfaceType.UIT_GetPsaConnectScreen;
                    break;

                case ApplicationId.AssetManagement:
                    ret = QuaneVelEnumUserinterfaceType.UIT_GetAssetManagementScreen;
                    break;

                case ApplicationId.AuditTrail:
                    ret = QuaneVelEnumUserinterfaceType.UIT_GetAuditTrailScreen;
                    break;

                case ApplicationId.Calibration:
                    ret = QuaneVelEnumUserinterfaceType.UIT_GetCalibrationScreen;
                    break;

                case ApplicationId.Configuration:
                    ret = QuaneVelEnumUserinterfaceType.UIT_GetConfig;
                    break;

                case ApplicationId.Diagnosis:
                    ret = QuaneVelEnumUserinterfaceType.UIT_GetPsaDiagnosticScreen;
                    break;

                case ApplicationId.Force:
                    ret = QuaneVelEnumUserinterfaceType.UIT_GetPsaForce;
                    break;

                case ApplicationId.Identify:
                    ret = QuaneVelEnumUserinterfaceType.UIT_GetMonitorIdentificationScreen;
                    break;

                case ApplicationId.MainOperation:
                    ret = QuaneVelEnumUserinterfaceType.UIT_GetMainTaskScreen;
                    break;

                case ApplicationId.NetworkManagement:
                    ret = QuaneVelEnumUserinterfaceType.UIT_GetNetworkManagementScreen;
                    break;

                case ApplicationId.Observe:
                    ret = QuaneVelEnumUserinterfaceType.UIT_GetPsaObserve;
                    break;

                case ApplicationId.OfflineCompare:
                    ret = QuaneVelEnumUserinterfaceType.UIT_GetOfflineCompareScreen;
                    break;

                case ApplicationId.OfflineParameterize:
                    ret = QuaneVelEnumUserinterfaceType.UIT_GetParameter;
                    break;

                case ApplicationId.OnlineCompare:
                    ret = QuaneVelEnumUserinterfaceType.UIT_GetOnlineCompareScreen;
                    break;

                case ApplicationId.OnlineParameterize:
                    ret = QuaneVelEnumUserinterfaceType.UIT_GetParameter2;
                    break;
            }
            return ret;
        }
        /// <summary>
        /// Get PW-type from fdt userinterface
        /// </summary>
        /// <param name="appid"></param>
        /// <returns></returns>
        public static QuaneVelEnumUserinterfaceType GetUserInterfaceType(string appid)
        {
            // Same fallback as the ApplicationId overload: null or an unknown name yields
            // UIT_GetParameter.
            QuaneVelEnumUserinterfaceType ret = QuaneVelEnumUserinterfaceType.UIT_GetParameter;
            if (appid == null)
            {
                return ret;
            }
            // A C# string switch compares case-sensitively, so "fdtForce" and "Force" give
            // UIT_GetPsaForce while "force" falls back to UIT_GetParameter.
            switch (appid)
            {
                // Each target accepts two spellings, the bare ApplicationId name and the same name
                // with an "fdt" prefix.
                case "fdtAdjustSetValue":
                case "AdjustSetValue":
                    ret = QuaneVelEnumUserinterfaceType.UIT_GetPsaConnectScreen;
                    break;

                case "fdtAssetManagement":
                case "AssetManagement":
                    ret = QuaneVelEnumUserinterfaceType.UIT_GetAssetManagementScreen;
                    break;

                case "fdtAuditTrail":
                case "AuditTrail":
                    ret = QuaneVelEnumUserinterfaceType.UIT_GetAuditTrailScreen;
                    break;

                case "fdtCalibration":
                case "Calibration":
                    ret = QuaneVelEnumUserinterfaceType.UIT_GetCalibrationScreen;
                    break;

                case "fdtConfiguration":
                case "Configuration":
                    ret = QuaneVelEnumUserinterfaceType.UIT_GetConfig;
                    break;

                case "fdtDiagnosis":
                case "Diagnosis":
                    ret = QuaneVelEnumUserinterfaceType.UIT_GetPsaDiagnosticScreen;
                    break;

                case "fdtForce":
                case "Force":
                    ret = QuaneVelEnumUserinterfaceType.UIT_GetPsaForce;
                    break;

                case "fdtIdentify":
                case "Identify":
                    ret = QuaneVelEnumUserinterfaceType.UIT_GetMonitorIdentificationScreen;
                    break;

                case "fdtMainOperation":
                case "MainOperation":
                    ret = QuaneVelEnumUserinterfaceType.UIT_GetMainTaskScreen;
                    break;

                case "fdtNetworkManagement":
                case "NetworkManagement":
                    ret = QuaneVelEnumUserinterfaceType.UIT_GetNetworkManagementScreen;
                    break;

                case "fdtObserve":
                case "Observe":
                    ret = QuaneVelEnumUserinterfaceType.UIT_GetPsaObserve;
                    break;

                case "fdtOfflineCompare":
                case "OfflineCompare":
                    ret = QuaneVelEnumUserinterfaceType.UIT_GetOfflineCompareScreen;
                    break;

                case "fdtOfflineParameterize":
                case "OfflineParameterize":
                    ret = QuaneVelEnumUserinterfaceType.UIT_GetParameter;
                    break;

                case "fdtOnlineCompare":
                case "OnlineCompare":
                    ret = QuaneVelEnumUserinterfaceType.UIT_GetOnlineCompareScreen;
                    break;

                case "fdtOnlineParameterize":
                case "OnlineParameterize":
                    ret = QuaneVelEnumUserinterfaceType.UIT_GetParameter2;
                    break;
            }
            return ret;
        }
    }
}
