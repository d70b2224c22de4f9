/*
 * Maps a diagnosis state to an English label and to a 16x16 icon drawn in code. Icons are cached
 * per state in a dictionary guarded by a lock, so each state is drawn once and the same Icon
 * instance is returned afterwards. GetColor only feeds that drawing.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using PWID.Enumerations;

namespace PWUtil5
{
   /// <summary>
   /// Text und Icon eines Diagnosezustands (NE107) für die Oberflächen.
   /// </summary>
   public static class DiagnosisInfo
   {
      /// <summary>
      /// This cache is shared by all threads, and it is read and written only inside the lock in
      /// GetIcon.
      /// </summary>
      private static readonly Dictionary<QuaneVelEnumProjectNodeDiagnosisState, Icon> m_Icons = new Dictionary<QuaneVelEnumProjectNodeDiagnosisState, Icon>();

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
            // Any value outside the listed states yields "Unknown".
            default: return "Unknown";
         }
      }

      /// <summary>16x16-Icon des Zustands (Platzhalter: ein Quadrat in der NE107-Farbe des Zustands, je Zustand einmal gezeichnet).</summary>
      public static Icon GetIcon(QuaneVelEnumProjectNodeDiagnosisState state)
      {
         // The lock makes the lookup and Add one step, so two threads cannot both draw an icon and
         // then collide on Add, which throws on a duplicate key.
         lock (m_Icons)
         {
            Icon icon;
            if (!m_Icons.TryGetValue(state, out icon))
            {
               using (Bitmap bmp = new Bitmap(16, 16))
               {
                  using (Graphics g = Graphics.FromImage(bmp))
                  using (Brush brush = new SolidBrush(GetColor(state)))
                  {
                     // The fill covers pixels 2 to 13. DrawRectangle with width 11 also spans 2 to
                     // 13, so the grey border lies on the fill's outer pixels and a 2-pixel
                     // transparent margin remains.
                     g.FillRectangle(brush, 2, 2, 12, 12);
                     g.DrawRectangle(Pens.DimGray, 2, 2, 11, 11);
                  }
                  // The icon is created from the bitmap's handle before the using block disposes
                  // the bitmap.
                  icon = Icon.FromHandle(bmp.GetHicon());
               }
               m_Icons.Add(state, icon);
            }
            return icon;
         }
      }

      private static Color GetColor(QuaneVelEnumProjectNodeDiagnosisState state)
      {
         switch (state)
         {
            case QuaneVelEnumProjectNodeDiagnosisState.OK: return Color.Green;
            case QuaneVelEnumProjectNodeDiagnosisState.Failure: return Color.Red;
            case QuaneVelEnumProjectNodeDiagnosisState.OutOfService: return Color.Yellow;
            case QuaneVelEnumProjectNodeDiagnosisState.MaintenanceRequired: return Color.Blue;
            case QuaneVelEnumProjectNodeDiagnosisState.FunctionCheck: return Color.Orange;
            // NotSupported, Wait, Undefined and any other unlisted state are drawn grey.
            default: return Color.Gray;
         }
      }
   }
}
