/*
 * Runs Updater.SearchUpdate on a background thread through delegate BeginInvoke and reports the
 * result as one of three events. The callback runs on a pool thread, so handlers are raised off
 * the caller's thread. Setting Abort_Operation before the search finishes stops the three result
 * events, but an exception still raises ServerError.
 */
namespace Finanzmanager.WebUpdater
{
    using System;

    public class UpdateCaller
    {
        private Updater _UPD = null;

        private SearchUpdateTask _UPDTask = null;

        private bool _Aborted = false;

        private bool _SaveAsDialog = false;

        public event NoUpdateFoundEventHandler NoUpdateFound;

        public event UpdateFoundEventHandler UpdateFound;

        public event ServerErrorEventHandler ServerError;

        public delegate void NoUpdateFoundEventHandler();

        private delegate Updater.SearchResult SearchUpdateTask();

        public delegate void UpdateFoundEventHandler();

        public delegate void ServerErrorEventHandler();

        public UpdateCaller(Updater UpdaterCLS, bool saveasdialog = false)
        {
            this._UPD = UpdaterCLS;
            this._SaveAsDialog = saveasdialog;
        }

        /// <summary>
        /// Returns at once; the delay is stored on the shared Updater, and SearchUpdate sleeps that
        /// many milliseconds before probing.
        /// </summary>
        public void Check4UpdateAsync(int delay = 0)
        {
            this._UPD.Delay = delay;
            this._UPDTask = new SearchUpdateTask(this._UPD.SearchUpdate);
            this._UPDTask.BeginInvoke(new AsyncCallback(this.UpdateAvailableCallback), null);
        }

        public bool Abort_Operation
        {
            get => this._Aborted;
            set => this._Aborted = value;
        }

        private void UpdateAvailableCallback(IAsyncResult ar)
        {
            try
            {
                // EndInvoke rethrows any exception from SearchUpdate, and the catch below turns it
                // into ServerError.
                Updater.SearchResult searchResult = this._UPDTask.EndInvoke(ar);

                // The flag is read only here, after the search has finished, so aborting does not
                // stop the network work; it only silences the result.
                if (this.Abort_Operation == false)
                {
                    if (searchResult == Updater.SearchResult.Yes)
                    {
                        this.UpdateFound?.Invoke();
                    }
                    else if (searchResult == Updater.SearchResult.No)
                    {
                        this.NoUpdateFound?.Invoke();
                    }
                    else
                    {
                        this.ServerError?.Invoke();
                    }
                }
            }
            catch (Exception ex)
            {
                this.ServerError?.Invoke();
                return;
            }
        }
    }
}
