/*
 * Checks a remote XML version file for a newer build and downloads that build. SearchUpdate sleeps
 * for Delay, probes the version file URL, then ReadVersionFile downloads and parses the same file
 * once for each of the Setup, Changelog and Notification sections. It keeps the online version,
 * build URL and changelog in fields that the download members read later. A parse failure shows a
 * message box and rethrows, and SearchUpdate maps that to Err. DownloadBuildAsync therefore
 * depends on a prior successful search for OnlineVersion and BuildURL, and it forwards its
 * WebClient events as DownloadProgressChanged and DownloadFileCompleted.
 */
using Finanzmanager.WebUpdater.Model;

namespace Finanzmanager.WebUpdater
{
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.IO;
    using System.Linq;
    using System.Net;
    using System.Reflection;
    using System.Text;
    using System.Threading;
    using System.Windows.Forms;
    using System.Xml.Linq;

    public class Updater
    {
        private WebClient _WebClient;

        private int _Delay;

        private Version _OnlineVersion;

        private Version _InstalledVersion;

        private string _BuildURL;

        private string _VersionFileURL;

        private string _UpdateCounterFile;

        private bool _UseCounterFile;

        public event DownloadProgressChangedEventHandler DownloadProgressChanged;

        public event DownloadFileCompletedEventHandler DownloadFileCompleted;

        public delegate void DownloadFileCompletedEventHandler(object sender, bool success);

        public delegate void DownloadProgressChangedEventHandler(object sender, DownloadProgressChangedEventArgs e);

        /// <summary>
        /// Err covers both an unreachable version file and any failure while parsing it.
        /// </summary>
        public enum SearchResult
        {
            No = 0,
            Yes = 1,
            Err = 3,
        }

        /// <summary>
        /// This one instance is reused across searches: list sections present in the file replace
        /// the earlier lists, while notifications are appended again each time.
        /// </summary>
        public Changelog Changelog { get; set; } = new Changelog();

        public Updater(Version CurrentAppVersion)
        {
            this._InstalledVersion = CurrentAppVersion;
        }

        public string BuildFileName
        {
            get
            {
                string[] strings = this._BuildURL.Split('/');
                return strings[strings.GetUpperBound(0)];
            }
        }

        public string BuildFileExtention
        {
            get
            {
                // Takes the segment after the last dot, so "Setup_1.2.exe" gives ".exe", and a
                // name without a dot such as "Setup" gives ".Setup".
                string[] strings = this.BuildFileName.Split('.');
                return "." + strings[strings.GetUpperBound(0)];
            }
        }

        public string VersionFileURL
        {
            get => this._VersionFileURL;

            set => this._VersionFileURL = value;
        }

        public Version OnlineVersion
        {
            get => this._OnlineVersion;

            set => this._OnlineVersion = value;
        }

        public Version InstalledVersion
        {
            get => this._InstalledVersion;

            set => this._InstalledVersion = value;
        }

        /// <summary>
        /// False before any download has been started, because _WebClient is created only by
        /// DownloadBuildAsync.
        /// </summary>
        public bool IsBusy => this._WebClient != null && this._WebClient.IsBusy;

        public int Delay
        {
            get => this._Delay;

            set => this._Delay = value;
        }

        public string BuildURL
        {
            get => this._BuildURL;

            set => this._BuildURL = value;
        }

        public string UpdateCounterFile
        {
            get => this._UpdateCounterFile;

            set => this._UpdateCounterFile = value;
        }

        public bool UseDownloadCounterFile
        {
            get => this._UseCounterFile;

            set => this._UseCounterFile = value;
        }

        public string SetupFolder { get; set; }

        public string SetupFile { get; set; }

        public long DownloadFileSize
        {
            // Each read makes a network request; it yields 0 when there is no URL or when the
            // request fails.
            get => string.IsNullOrEmpty(this.BuildURL) ? 0L : this.GetDownloadFileSize();
        }

        /// <summary>
        /// Reachability test: opening a readable stream counts as available, and any exception
        /// counts as unavailable.
        /// </summary>
        private bool IsURLAvailable(string Url)
        {
            try
            {
                Stream stream = new WebClient().OpenRead(Url);

                if (stream == null)
                {
                    return false;
                }

                stream.ToString();
                stream.Dispose();

                return true;
            }
            catch (Exception ex)
            {
                return false;
            }
        }

        /// <summary>
        /// Exceptions are not caught here; they reach the Get*Info caller, which reports and
        /// rethrows them.
        /// </summary>
        private string ReadInternetFile(string url)
        {
            WebRequest request = WebRequest.Create(url);
            request.Method = "GET";
            WebResponse response = request.GetResponse();
            // Encoding.Default decodes the body with the system's default code page rather than by
            // the response's declared charset.
            StreamReader streamReader = new StreamReader(response.GetResponseStream(), Encoding.Default);

            string text = streamReader.ReadToEnd();

            streamReader.Close();
            response.Close();

            return text;
        }

        private bool UpdateCounter(string Version)
        {
            try
            {
                WebRequest request = WebRequest.Create(this.UpdateCounterFile + "?Version=" + Version);
                request.Method = "GET";
                request.GetResponse().Close();

                return true;
            }
            catch (Exception ex)
            {
                return false;
            }
        }

        private void WebClient_DownloadProgressChanged(object sender, DownloadProgressChangedEventArgs e)
        {
            this.DownloadProgressChanged?.Invoke(this, e);
        }

        private void WebClient_DownloadFileCompleted(object sender, AsyncCompletedEventArgs e)
        {
            if (e.Error == null)
            {
                this.DownloadFileCompleted?.Invoke(this, true);
            }
            else
            {
                this.DownloadFileCompleted?.Invoke(this, false);
            }
        }

        private long GetDownloadFileSize()
        {
            try
            {
                using (WebClient webClient = new WebClient())
                {
                    using (webClient.OpenRead(this.BuildURL))
                    {
                        // A missing Content-Length header throws here, and the catch turns that
                        // into 0.
                        return long.Parse(webClient.ResponseHeaders["Content-Length"].ToString());
                    }
                }
            }
            catch (Exception ex)
            {
                return 0L;
            }
        }

        /// <summary>
        /// Blocks the calling thread. Version comparison decides the result: online 1.3.0 against
        /// installed 1.2.5 gives Yes, and equal versions give No. Note that "1.2" is less than
        /// "1.2.0", because an undefined component compares below 0.
        /// </summary>
        public SearchResult SearchUpdate()
        {
            if (this._Delay > 0)
            {
                Thread.Sleep(this._Delay);
            }

            if (this.IsURLAvailable(this._VersionFileURL))
            {
                try
                {
                    this.ReadVersionFile(this._VersionFileURL);

                    // Each Get*Info method either returns true or throws, so reaching this
                    // comparison means all three sections were parsed.
                    return (this._OnlineVersion > this._InstalledVersion) ? SearchResult.Yes : SearchResult.No;
                }
                catch
                {
                    return SearchResult.Err;
                }
            }
            else
            {
                return SearchResult.Err;
            }
        }

        /// <summary>
        /// Returns true once the download has started, not once it has finished; completion arrives
        /// through DownloadFileCompleted. Only a malformed BuildURL is caught; other exceptions,
        /// such as one from a null OnlineVersion, propagate.
        /// </summary>
        public bool DownloadBuildAsync(string target)
        {
            try
            {
                if (this.UseDownloadCounterFile)
                {
                    // The counter request runs synchronously before the download, and its result
                    // is ignored, so a counter failure does not block the download.
                    this.UpdateCounter(this.OnlineVersion.ToString());
                }

                // A new WebClient is created on each call, and the field keeps only the latest one
                // for IsBusy and CancelDownload.
                this._WebClient = new WebClient();
                this._WebClient.DownloadProgressChanged += new System.Net.DownloadProgressChangedEventHandler(this.WebClient_DownloadProgressChanged);
                this._WebClient.DownloadFileCompleted += new AsyncCompletedEventHandler(this.WebClient_DownloadFileCompleted);
                Uri myUri = new Uri(this.BuildURL);
                this._WebClient.DownloadFileAsync(myUri, target);

                return true;
            }
            catch (UriFormatException ex)
            {
                MessageBox.Show(ex.Message);
                return false;
            }
        }

        public void CancelDownload()
        {
            // Requires an earlier DownloadBuildAsync, since _WebClient is null until then.
            this._WebClient.CancelAsync();
        }

        /// <summary>
        /// Each of the three calls downloads and parses the file again, so one search makes three
        /// GET requests plus the availability probe.
        /// </summary>
        private bool ReadVersionFile(string Url)
        {
            if (!this.GetSetupInfo(Url))
            {
                return false;
            }

            if ((!this.GetChangeLogInfo(Url))) {
                return false;
            }

            if ((!this.GetNotificationInfo(Url))) {
                return false;
            }

            return true;
        }

        private string CombineUrl(string Part1, string Part2)
        {
            return Part1.EndsWith("/") ? Part1 + Part2 : Part1 + "/" + Part2;
        }

        /// <summary>
        /// Expects Root/Setup/Version and Root/Setup/Download with File and Folder children. A
        /// missing Setup section leaves the earlier values unchanged and still returns true.
        /// </summary>
        private bool GetSetupInfo(string url)
        {
            try
            {
                var xDocument = XDocument.Parse(this.ReadInternetFile(url));
                var xElement = xDocument.Root.Element("Setup");

                if (xElement != null)
                {

                    // If an element name repeats, the later element overwrites the values from the
                    // earlier one.
                    foreach (var element in xElement.Elements())
                    {
                        if (element.Name == "Version")
                        {
                            this._OnlineVersion = new Version(element.Value);
                        }
                        else if (element.Name == "Download")
                        {
                            this.SetupFile = element.Element("File").Value;
                            this.SetupFolder = element.Element("Folder").Value;
                        }
                    }

                    this._BuildURL = this.CombineUrl(this.SetupFolder, this.SetupFile);
                }

                return true;
            }
            catch (Exception ex)
            {
                // The message box appears on the calling thread, which is a pool thread when the
                // search is started by UpdateCaller. The new exception carries only the message
                // text, not the original as its inner exception.
                MessageBox.Show($"Error parsing XML - Section[Setup]. {Environment.NewLine}{ex.Message}", "Searching for Update ...", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                throw new Exception($"Error parsing XML - Section[Setup]. {Environment.NewLine}{ex.Message}");
            }
        }

        private bool GetChangeLogInfo(string url)
        {
            try
            {
                var xDocument = XDocument.Parse(this.ReadInternetFile(url));
                var xElement = xDocument.Root.Element("Changelog");

                if (xElement != null) {
                    // Matches every public Changelog property by name. For example,
                    // <New><Item>Export</Item></New> sets New to a list holding "Export". The new
                    // list replaces the old one, and properties with no matching element keep
                    // their lists.
                    foreach(PropertyInfo x in this.Changelog.GetType().GetProperties()) {
                        if (xElement.Descendants(x.Name).Count() > 0) {
                            var item = xElement.Element(x.Name);

                            List<string> values = new List<string>();

                            foreach (var element in item.Elements()) {
                                values.Add(element.Value);
                            }

                            x.SetValue(this.Changelog, values);
                        }
                    }
                }

                return true;
            }
            catch (Exception ex)
            {
                MessageBox.Show($"Error parsing XML - Section[ChangeLog]. {Environment.NewLine}{ex.Message}", "Searching for Update ...", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                throw new Exception($"Error parsing XML - Section[ChangeLog]. {Environment.NewLine}{ex.Message}");
            }
        }

        private bool GetNotificationInfo(string url) 
        {
            try
            {
                var xDocument = XDocument.Parse(this.ReadInternetFile(url));
                var xElement = xDocument.Root.Element("Notification");

                if (xElement != null)
                {
                    foreach (var element in xElement.Elements())
                    {
                        // The element's local name picks the type, e.g.
                        // <Important>text</Important> becomes Important. Names that are not enum
                        // members, UnSet, and elements with empty text are skipped.
                        if (Enum.TryParse(element.Name.LocalName, out Notification.EType type)) {
                            if (type != Notification.EType.UnSet) {
                                if (element.Value != null && !string.IsNullOrEmpty(element.Value.ToString())) {
                                    this.Changelog.Notifications.Add(new Notification() { Type = type, Message = element.Value.ToString() });
                                }
                            }
                        }
                    }
                }

                return true;
            }
            catch (Exception ex)
            {
                MessageBox.Show($"Error parsing XML - Section[Notification]. {Environment.NewLine}{ex.Message}", "Searching for Update ...", MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                throw new Exception($"Error parsing XML - Section[Notification]. {Environment.NewLine}{ex.Message}");
            }
        }
    }
}
