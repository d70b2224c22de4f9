using System;
using System.Collections.Generic;
using System.Diagnostics;

namespace PWUtil5
{
   /// <summary>
   /// Debug- und Trace-Ausgaben über System.Diagnostics.Trace. Ablaufverfolgung (TraceIn/Out, ShowData)
   /// nur wenn mit SetDebugActiveState eingeschaltet; Exceptions und Fehler immer.
   /// </summary>
   public static class PWDebug
   {
      public enum TraceEvent
      {
         Error = 1,
         Trace = 2
      }

      private static bool m_Active;
      private static readonly List<Type> m_DescriptorTypes = new List<Type>();

      public static void SetDebugActiveState(bool active) { m_Active = active; }

      /// <summary>Merkt sich einen Typ, dessen Instanzen als Sender von Meldungen auftreten.</summary>
      public static void AddDescriptorType(Type type)
      {
         lock (m_DescriptorTypes)
         {
            if (!m_DescriptorTypes.Contains(type)) m_DescriptorTypes.Add(type);
         }
      }

      private static string Caller(int skip)
      {
         var m = new StackFrame(skip + 1, false).GetMethod();
         return m == null ? "?" : m.DeclaringType + "." + m.Name;
      }

      private static void Write(string category, string text)
      {
         Trace.WriteLine(DateTime.Now.ToString("HH:mm:ss.fff") + " " + text, category);
      }

      public static void TraceIn()
      {
         if (m_Active) Write("TRACE", "IN  " + Caller(1));
      }

      public static void TraceOut(object result = null)
      {
         if (m_Active) Write("TRACE", "OUT " + Caller(1) + (result == null ? "" : " = " + result));
      }

      public static void TraceFdtIn(string text, object sender)
      {
         if (m_Active) Write("FDT", "IN  " + text + " (" + sender + ")");
      }

      public static void TraceFdtOut(string text, object sender)
      {
         if (m_Active) Write("FDT", "OUT " + text + " (" + sender + ")");
      }

      public static void ShowData(object level, string text)
      {
         ShowData(null, level, text);
      }

      public static void ShowData(object sender, object level, string text)
      {
         if (m_Active) Write("DATA", "[" + level + "] " + (sender == null ? "" : sender + ": ") + text);
      }

      /// <summary>Wie ShowData(sender, level, text), mit dem betroffenen Objekt data.</summary>
      public static void ShowData(object sender, object data, object level, string text)
      {
         ShowData(sender, level, text + (data == null ? "" : " (" + data + ")"));
      }

      public static void ShowError(object sender, string text)
      {
         Write("ERROR", (sender == null ? "" : sender + ": ") + text);
      }

      public static void ShowException(Exception ex, string text = "")
      {
         Write("EXCEPTION", Caller(1) + " " + text + Environment.NewLine + ex);
      }

      public static void TraceActionException(object sender, Exception ex)
      {
         Write("EXCEPTION", (sender == null ? "" : sender + ": ") + ex);
      }
   }
}
