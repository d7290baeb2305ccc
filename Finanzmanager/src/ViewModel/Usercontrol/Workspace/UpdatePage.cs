/*
 * Runs the update screen. RunSearch starts a background check through the update caller, and its
 * handlers copy the online version, download size and changelog into bindable properties and
 * enable the download command. Downloading writes the installer to a temporary path, and progress
 * events update a text and a percentage. On success the install command fires at once, starts the
 * installer with a silent argument and shuts the application down; on failure the partial file is
 * deleted and a warning is shown. The private _CanDownload and _CanInstall flags are the only
 * state the command predicates read.
 */
using Finanzmanager.Utilities;
using Finanzmanager.Utilities.CustomTypes;
using Finanzmanager.WebUpdater;
using Finanzmanager.WebUpdater.Model;
using Microsoft.Practices.Unity;
using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Windows;

namespace Finanzmanager.ViewModel.Usercontrol.Workspace {
    public class UpdatePage : WorkspaceBase {
        private Changelog _Changelog;
        private int _DownloadProgressValue;
        private long _DownloadFileSize;
        /// <summary>
        /// Read by the download command's predicate; set when a newer version is found and after
        /// every finished download, and cleared while a download runs.
        /// </summary>
        private bool _CanDownload = false;
        /// <summary>
        /// Set only after a successful download.
        /// </summary>
        private bool _CanInstall = false;
        private bool _ShowDownloadProgress = false;
        private string _StatusMessages = string.Empty;
        private string _DownloadProgressText = string.Empty;
        /// <summary>
        /// Shown until a search reports the real online version, and restored by ResetControls.
        /// </summary>
        private string _OnlineVersion = "0.0.0.0";

        public UpdatePage(string name, bool preRender, IUnityContainer unityContainer = null)
          : base(name, preRender, unityContainer) {
            // CreateCommands clears both command collections first, so only the two update
            // commands remain afterwards.
            CreateCommands();

            // The installed version comes from the running assembly, and the updater is told to
            // report downloads to a counter file.
            Updater = new Updater(App.AppAssemblyName.Version) {
                UseDownloadCounterFile = true,
                VersionFileURL = "https://www.sybetro.de/downloads/finanzmanager/newest/Version.xml",
                UpdateCounterFile = "https://www.sybetro.de/downloads/finanzmanager/updatecounter.php"
            };
            // The search handlers are attached once here; they wrap their work in
            // Dispatcher.Invoke so the bound properties change on the UI thread.
            UpdateCaller = new UpdateCaller(Updater, false);
            UpdateCaller.UpdateFound += UpdateAvailableHandler;
            UpdateCaller.NoUpdateFound += NoUpdateFoundHandler;
            Updater.DownloadProgressChanged += DownloadProgress_Changed;
            Updater.DownloadFileCompleted += DownloadComplete;
        }

        /// <summary>
        /// Raised inside the dispatcher call for both outcomes of a search, found or not.
        /// </summary>
        public event EventHandler UpdateSearchFinished;
        private Updater Updater { get; }
        private UpdateCaller UpdateCaller { get; }
        /// <summary>
        /// Set by the download command and reused both to launch the installer and to delete a
        /// failed download.
        /// </summary>
        private string TemporaryDownloadFile { get; set; }

        /// <summary>
        /// Unlike the other properties, this one raises no change notification.
        /// </summary>
        public bool IsNewVersionAvailable { get; set; }

        public string StatusMessages {
            get => _StatusMessages;
            set {
                _StatusMessages = value;
                OnPropertyChanged("StatusMessages");
            }
        }
        public string OnlineVersion {
            get => _OnlineVersion;
            set {
                _OnlineVersion = value;
                OnPropertyChanged("OnlineVersion");
            }
        }
        public string InstalledVersion => App.AppAssemblyName.Version.ToString();
        public int DownloadProgressValue {
            get => _DownloadProgressValue;
            set {
                _DownloadProgressValue = value;
                OnPropertyChanged("DownloadProgressValue");
            }
        }
        public bool ShowDownloadProgress {
            get => _ShowDownloadProgress;
            set {
                _ShowDownloadProgress = value;
                OnPropertyChanged("ShowDownloadProgress");
            }
        }
        public Changelog Changelog {
            get => _Changelog;
            set {
                _Changelog = value;
                OnPropertyChanged("Changelog");
            }
        }
        public string DownloadProgressText {
            get => _DownloadProgressText;
            set {
                _DownloadProgressText = value;
                OnPropertyChanged("DownloadProgressText");
            }
        }
        public long DownloadFileSize {
            get => _DownloadFileSize;
            set {
                _DownloadFileSize = value;
                OnPropertyChanged("DownloadFileSize");
            }
        }

        private void CreateCommands() {
            Commands.Clear();
            AttachedCommands.Clear();

            // Each command passes its own key as the parameter, and CommandFired switches on that
            // key.
            Commands.Add("BtnDownload", new Command("BtnDownload", lng.GetValue("UpdatePage", "BtnDownload", "Herunterladen"), new RelayCommand(CommandFired, (o) => _CanDownload, true)));
            Commands.Add("BtnInstall", new Command("BtnInstall", lng.GetValue("UpdatePage", "BtnInstall", "Installieren"), new RelayCommand(CommandFired, (o) => _CanInstall, true)));
        }

        private void CommandFired(object sender) {
            if (sender == null)
                return;

            switch (sender.ToString()) {
                case "BtnDownload":
                    // Starts the progress text at zero bytes of the size that was reported during
                    // the search.
                    DownloadProgressText = "0 / " + Common.GetFileSize("", _DownloadFileSize);
                    ShowDownloadProgress = true;

                    TemporaryDownloadFile = GetRandomTempFile();
                    // Registered for cleanup before the download begins, so the installer file is
                    // tracked even if the download fails.
                    Controller.TempFile.AddFilenameToCleanupList(TemporaryDownloadFile);
                    // The main window is blocked only when the asynchronous download actually
                    // starts; DownloadComplete unblocks it.
                    if (Updater.DownloadBuildAsync(TemporaryDownloadFile)) {
                        Application.Current.MainWindow.IsHitTestVisible = false;
                    }

                    // Cleared even when the download did not start, which leaves the button
                    // disabled until another search finds an update.
                    _CanDownload = false;
                    break;

                case "BtnInstall":
                    // Starts the downloaded installer through the shell with the "/silent"
                    // argument.
                    Process proc = new Process();
                    proc.StartInfo = new ProcessStartInfo {
                        Arguments = "/silent",
                        UseShellExecute = true,
                        FileName = TemporaryDownloadFile
                    };
                    try {
                        proc.Start();
                    } catch (Exception) {
                        // If the installer cannot start, the application keeps running and no
                        // message is shown.
                        break;
                    }

                    (Application.Current as App).Shutdown();
                    break;
            }
        }

        /// <summary>
        /// IsNewVersionAvailable, Changelog and DownloadFileSize are not reset here; the next
        /// search result overwrites them.
        /// </summary>
        private void ResetControls() {
            _CanDownload = false;
            _CanInstall = false;
            OnlineVersion = "0.0.0.0";
            StatusMessages = string.Empty;
            ShowDownloadProgress = false;
        }

        /// <summary>
        /// Uses a fixed setup name in the temp folder and first tries to delete an old copy. If
        /// that copy cannot be deleted, for example because it is locked, random names with the
        /// build extension are tried until one does not exist.
        /// </summary>
        private string GetRandomTempFile() {
            string f = Path.GetTempPath() + "FinanzmanagerV8-Setup" + Updater.BuildFileExtention;
            if (File.Exists(f)) {
                try { File.Delete(f); } catch {}
                if (File.Exists(f)) {
                    for (; File.Exists(f); f = Path.GetTempPath() + Path.GetRandomFileName() + Updater.BuildFileExtention)
                        continue;
                }
            }

            return f;
        }

        private void DownloadProgress_Changed(object sender, DownloadProgressChangedEventArgs e) {
            // Both sizes go through Common.GetFileSize, while the percentage from WebClient-style
            // event args drives the progress value.
            DownloadProgressText = $"{Common.GetFileSize("", e.BytesReceived)} / {Common.GetFileSize("", _DownloadFileSize)}";
            DownloadProgressValue = e.ProgressPercentage;
        }

        private void DownloadComplete(object sender, bool success) {
            Application.Current.MainWindow.IsHitTestVisible = true;
            // Download is re-enabled in both outcomes, so a failed attempt can be retried.
            _CanDownload = true;
            ShowDownloadProgress = false;
            if (success) {
                _CanInstall = true;
                // Calls the handler directly, so installation begins without the user pressing the
                // install button.
                CommandFired("BtnInstall");
            } else {
                try {
                    // Removes the partial file and ignores any error, for example when the file
                    // was never created.
                    File.Delete(TemporaryDownloadFile);
                } catch { }
                App.ShowMsgBox(lng.GetValue("UpdatePage", "MessageDownloadError", "Die Datei konnte nicht heruntergeladen werden. Bitte versuchen Sie es zu einem späteren Zeitpunkt noch einmal."), MessageBoxButton.OK, MessageBoxImage.Warning);
            }
        }

        private void UpdateAvailableHandler() {
            // Invoke blocks the calling thread until the UI thread has applied the results.
            Application.Current.Dispatcher.Invoke(() => {
                IsNewVersionAvailable = true;
                OnlineVersion = Updater.OnlineVersion.ToString();
                DownloadFileSize = Updater.DownloadFileSize;
                StatusMessages = Classes.Functions.Common.ReplaceString(lng.GetValue("UpdatePage", "MessageNewerVersion", "Eine neuere Version von #Placeholder# steht zur Verfügung."), "#Placeholder#", App.ProductName);
                Changelog = Updater.Changelog;

                _CanDownload = true;

                UpdateSearchFinished?.Invoke(this, new EventArgs());
            });
        }

        private void NoUpdateFoundHandler() {
            Application.Current.Dispatcher.Invoke(() => {
                IsNewVersionAvailable = false;
                UpdateSearchFinished?.Invoke(this, new EventArgs());
            });
        }

        public void RunSearch(int Delay = 0) {
            ResetControls();
            // Clears the abort flag before each search so a previous abort does not cancel the new
            // one.
            UpdateCaller.Abort_Operation = false;
            UpdateCaller.Check4UpdateAsync(Delay);
        }

        public override void isSwitchToView() {

        }
    }
}
