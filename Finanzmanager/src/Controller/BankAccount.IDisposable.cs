using System;

namespace Finanzmanager.Controller
{

    #region .:: Bankkontenactivity ::.
    /// <summary>
    /// Bankkontenactivity
    /// </summary>
    public partial class BankAccount : IDisposable
    {

        #region .:: IDisposable ::.
        /// <summary>
        /// To detect redundant calls
        /// </summary>
        private bool disposedValue = false;

        /// <summary>
        /// IDisposable
        /// </summary>
        /// <param name="disposing">Objekt wird gelöscht</param>
        protected virtual void Dispose(bool disposing)
        {
            // No resources are released here; the flag only marks the instance as disposed.
            if (!disposedValue)
            {
            }
            disposedValue = true;
        }

        /// <summary>
        /// This code added to correctly implement the disposable pattern.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            // Suppressing finalization has no effect when no finalizer is declared, but keeps the
            // usual pattern for derived classes.
            GC.SuppressFinalize(this);
        }
        #endregion
    }
    #endregion
}
