using System;
using System.Collections.Generic;
using System.Diagnostics;
using PWID.Enumerations;
using PWID.Interfaces;

namespace PWUtil5
{
   /// <summary>
   /// Debug- und Trace-Ausgaben über System.Diagnostics.Trace. Ablaufverfolgung (TraceIn/Out, ShowData)
   /// nur wenn mit SetDebugActiveState eingeschaltet; Exceptions und Fehler immer. Solange eingeschaltet,
   /// geht jede Ausgabe auch an das dabei übergebene Log (das des Kernels, das der Monitor zeigt).
   /// </summary>
   public static class PWDebug
   {
      public enum TraceEvent
      {
         Error = 1,
         Trace = 2
      }

      private static bool m_Active;
      private static Action<IQuaneVelDescriptor, IQuaneVelDescriptor, QuaneVelEnumLogTyp, string> m_Log;
      /// <summary>Set while this thread writes to the log, so the log's own traces do not go back into it.</summary>
      [ThreadStatic] private static bool m_Logging;
      private static readonly List<Type> m_DescriptorTypes = new List<Type>();

      /// <summary>log (source, destination, log type, text) receives the output while active.</summary>
      public static void SetDebugActiveState(bool active, Action<IQuaneVelDescriptor, IQuaneVelDescriptor, QuaneVelEnumLogTyp, string> log = null)
      {
         m_Log = active ? log : null;
         m_Active = active;
      }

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

      /// <summary>text to the trace; logtext (sender and destination as descriptors) to the log, if one is set.</summary>
      private static void Write(string category, string text, QuaneVelEnumLogTyp typ, string logtext, object sender = null, object destination = null)
      {
         Trace.WriteLine(DateTime.Now.ToString("HH:mm:ss.fff") + " " + text, category);
         var log = m_Log;
         if (log == null || m_Logging) return;
         m_Logging = true;
         try { log(sender as IQuaneVelDescriptor, destination as IQuaneVelDescriptor, typ, logtext); }
         finally { m_Logging = false; }
      }

      public static void TraceIn()
      {
         if (m_Active) { string c = Caller(1); Write("TRACE", "IN  " + c, QuaneVelEnumLogTyp.TRACE_LOG, "+" + c); }
      }

      public static void TraceOut(object result = null)
      {
         if (m_Active) { string c = Caller(1) + (result == null ? "" : " = " + result); Write("TRACE", "OUT " + c, QuaneVelEnumLogTyp.TRACE_LOG, "-" + c); }
      }

      public static void TraceFdtIn(string text, object sender)
      {
         if (m_Active) Write("FDT", "IN  " + text + " (" + sender + ")", QuaneVelEnumLogTyp.TRACE_LOG, "+" + text, sender, sender);
      }

      public static void TraceFdtOut(string text, object sender)
      {
         if (m_Active) Write("FDT", "OUT " + text + " (" + sender + ")", QuaneVelEnumLogTyp.TRACE_LOG, "-" + text, sender, sender);
      }

      public static void ShowData(object level, string text)
      {
         ShowData(null, level, text);
      }

      public static void ShowData(object sender, object level, string text)
      {
         ShowData(sender, null, level, text);
      }

      /// <summary>Wie ShowData(sender, level, text), mit dem betroffenen Objekt data (im Log das Ziel).</summary>
      public static void ShowData(object sender, object data, object level, string text)
      {
         if (m_Active) Write("DATA", "[" + level + "] " + (sender == null ? "" : sender + ": ") + text + (data == null ? "" : " (" + data + ")"), QuaneVelEnumLogTyp.CONSOLE_LOG, text, sender, data);
      }

      public static void ShowError(object sender, string text)
      {
         Write("ERROR", (sender == null ? "" : sender + ": ") + text, QuaneVelEnumLogTyp.SYSTEM_ERROR_LOG, text, sender);
      }

      public static void ShowException(Exception ex, string text = "")
      {
         string c = Caller(1) + " " + text;
         Write("EXCEPTION", c + Environment.NewLine + ex, QuaneVelEnumLogTyp.SYSTEM_ERROR_LOG, c.TrimEnd() + ": " + ex.Message);
      }

      public static void TraceActionException(object sender, Exception ex)
      {
         Write("EXCEPTION", (sender == null ? "" : sender + ": ") + ex, QuaneVelEnumLogTyp.SYSTEM_ERROR_LOG, ex.Message, sender);
      }
   }
}
