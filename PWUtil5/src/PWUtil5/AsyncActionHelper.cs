using System;
using System.Linq;
using System.Threading;
using System.Windows.Forms;
using PWID.Enumerations;
using PWID.EventArgs;
using PWID.Interfaces;

namespace PWUtil5
{
   /// <summary>
   /// Synchrone Aufrufe der asynchronen Fenster-Funktionen des UI-Kernels: Begin, warten, End.
   /// Im GUI-Thread werden beim Warten die Nachrichten weiter verarbeitet.
   /// </summary>
   public static class AsyncActionHelper
   {
      public static QuaneVelEnumMessageReturn ShowMessageBox(IQuaneVelUIKernel kernel, IQuaneVelDescriptor source, string text, string caption, QuaneVelEnumMessageTypes buttons)
      {
         IAsyncResult ar = kernel.BeginShowMessageBox(clsGuid.GetGuid(false), source, text, caption, buttons, null, null);
         Wait(ar);
         return kernel.EndShowMessageBox(ar);
      }

      /// <returns>Rückgabe von EndShowModalWindow</returns>
      public static string ShowModalWindow(IQuaneVelUIKernel kernel, IQuaneVelDescriptor source, QuaneVelEnumUserinterfaceType typ, string typinfo, EventHandler<QuaneVelEventWindowArgs> loaded = null)
      {
         IAsyncResult ar = kernel.BeginShowModalWindow(clsGuid.GetGuid(false), source, typ, typinfo, loaded, null, null);
         Wait(ar);
         return kernel.EndShowModalWindow(ar);
      }

      /// <returns>false, wenn das Fenster das Entladen ablehnt</returns>
      public static bool UnloadWindow(IQuaneVelWindow wnd)
      {
         IAsyncResult ar = wnd.BeginUnload(clsGuid.GetGuid(false), null, null);
         Wait(ar);
         return wnd.EndUnload(ar);
      }

      /// <summary>Waits for the end of ar; on the GUI thread the messages go on being processed.</summary>
      public static void Wait(IAsyncResult ar)
      {
         if (!OnGuiThread()) return;
         while (!ar.IsCompleted)
         {
            Application.DoEvents();
            Thread.Sleep(10);
         }
      }

      /// <summary>
      /// Whether the caller runs on the thread of the open windows. Application.MessageLoop does not tell:
      /// under Mono it stays false once a nested modal loop has ended.
      /// </summary>
      private static bool OnGuiThread()
      {
         try { return Application.OpenForms.Cast<Form>().Any(f => f.IsHandleCreated && !f.InvokeRequired); }
         catch (InvalidOperationException) { return Application.MessageLoop; }
      }
   }
}
