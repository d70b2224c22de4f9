using System;

namespace PWUtil5
{
   /// <summary>
   /// Basisklasse mit Dispose-Muster: Unterklassen überschreiben Dispose(bool) und liefern true bei Erfolg.
   /// </summary>
   public abstract class clsBase : IDisposable
   {
      private int m_Disposed = 0;

      ~clsBase()
      {
         Dispose(false);
      }

      public void Dispose()
      {
         if (System.Threading.Interlocked.Exchange(ref m_Disposed, 1) == 0)
         {
            if (Dispose(true)) GC.SuppressFinalize(this);
         }
      }

      protected virtual bool Dispose(bool disposing)
      {
         return true;
      }

      public bool IsDisposed
      {
         get { return m_Disposed != 0; }
      }
   }
}
