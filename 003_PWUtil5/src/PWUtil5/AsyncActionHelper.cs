using System;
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

      private static void Wait(IAsyncResult ar)
      {
         while (!ar.IsCompleted && Application.MessageLoop)
         {
            Application.DoEvents();
            Thread.Sleep(10);
         }
      }
   }
}
