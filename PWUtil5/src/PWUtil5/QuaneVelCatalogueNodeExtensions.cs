/*
 * Formats a catalogue node's device-type or DTM version for display, appending the date when one
 * is known.
 */
using System;
using PWID.Interfaces;

namespace PWUtil5
{
   /// <summary>
   /// Anzeigetexte eines Katalogknotens: Version und, falls bekannt, Datum ("1.2 / 2010-05-01").
   /// </summary>
   public static class QuaneVelCatalogueNodeExtensions
   {
      public static string DeviceTypeVersionDisplayString(this IQuaneVelCatalogueNode node)
      {
         return VersionDisplayString(node.DeviceTypeVersion, node.DeviceTypeVersionDate);
      }

      public static string DTMVersionDisplayString(this IQuaneVelCatalogueNode node)
      {
         return VersionDisplayString(node.DTMVersion, node.DTMVersionDate);
      }

      private static string VersionDisplayString(string version, string date)
      {
         // A null or empty date returns the version alone, even if that is null. Otherwise the
         // result is "version / date", for example "1.2 / " followed by the date text.
         return string.IsNullOrEmpty(date) ? version : version + " / " + date;
      }
   }
}
