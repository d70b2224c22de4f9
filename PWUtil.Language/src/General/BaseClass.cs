/*
 * Gives subclasses a Dispose that runs their Dispose(bool) override with true at most once and
 * suppresses finalization only when the override returns true; otherwise the finalizer later calls
 * it with false.
 */
using System;
using System.Threading;

namespace PWUtil.Language.Classes.General
{
    public abstract class BaseClass : IDisposable
    {
        private int m_Disposed = 0;
        #region Constructor/Destructor

        public BaseClass()
        {
        }

        ~BaseClass()
        {
            DoDispose(false);
        }

        #endregion

        #region Public methods

        public void Dispose()
        {
            // Interlocked.Exchange lets only the first caller proceed, even across threads;
            // IsDisposed turns true here whether or not the override succeeds.
            if (System.Threading.Interlocked.Exchange(ref m_Disposed, 1) == 0)
            {
                if (DoDispose(true))
                {
                    GC.SuppressFinalize(this);
                }
            }
        }

        /// <summary>
        /// Returning false keeps the finalizer registered.
        /// </summary>
        protected virtual bool Dispose(bool disposing)
        {
            return true;
        }

        internal bool IsDisposed
        {
            get { return !(m_Disposed == 0); }
        }
        #endregion
        #region Private methods

        private bool DoDispose(bool flag)
        {
            bool result = false;

            result = Dispose(flag);

            return result;
        }

        #endregion
    }
}
