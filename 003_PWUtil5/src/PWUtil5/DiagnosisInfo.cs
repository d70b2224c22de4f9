using System;
using System.Drawing;
using PWID.Enumerations;

namespace PWUtil5
{
   /// <summary>
   /// Text und Icon eines Diagnosezustands (NE107) für die Oberflächen.
   /// </summary>
   public static class DiagnosisInfo
   {
      private static Icon m_Icon;

      public static string GetText(QuaneVelEnumProjectNodeDiagnosisState state)
      {
         switch (state)
         {
            case QuaneVelEnumProjectNodeDiagnosisState.NotSupported: return "Not supported";
            case QuaneVelEnumProjectNodeDiagnosisState.FunctionCheck: return "Function check";
            case QuaneVelEnumProjectNodeDiagnosisState.MaintenanceRequired: return "Maintenance required";
            case QuaneVelEnumProjectNodeDiagnosisState.OutOfService: return "Out of service";
            case QuaneVelEnumProjectNodeDiagnosisState.Failure: return "Failure";
            case QuaneVelEnumProjectNodeDiagnosisState.OK: return "OK";
            case QuaneVelEnumProjectNodeDiagnosisState.Wait: return "Wait";
            case QuaneVelEnumProjectNodeDiagnosisState.Undefined: return "Undefined";
            default: return "Unknown";
         }
      }

      /// <summary>16x16-Icon des Zustands (Platzhalter: ein leeres Icon für alle Zustände).</summary>
      public static Icon GetIcon(QuaneVelEnumProjectNodeDiagnosisState state)
      {
         if (m_Icon == null)
            m_Icon = new Icon(typeof(DiagnosisInfo).Assembly.GetManifestResourceStream("PWUtil5.Resources.DiagnosisState.ico"));
         return m_Icon;
      }
   }
}
