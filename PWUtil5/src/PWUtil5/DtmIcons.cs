using System.Drawing;

namespace PWUtil5
{
   /// <summary>Art eines DTM-Symbols in Katalog, Projekt und Scan.</summary>
   public enum enumDtmIconType
   {
      Generic,
      NonGeneric,
      ScannableBus,
      Channel,
      stDeviceDefault,
      Error,
      NoDtm
   }

   /// <summary>
   /// Symbole der DTM-Knoten (Platzhalter: ein leeres 16x16-Icon für alle Arten).
   /// </summary>
   public static class DtmIcons
   {
      public static Icon GetIcon(enumDtmIconType typ)
      {
         return new Icon(typeof(DtmIcons).Assembly.GetManifestResourceStream("PWUtil5.Resources.DiagnosisState.ico"));
      }
   }
}
