/*
 * Drives Updater and UpdateCaller against a small HTTP server on loopback that answers every
 * request, whatever its path, with one fixed body. SearchUpdate compares the version in the served
 * XML with the version given to the constructor. UpdateCaller and the download report their
 * results through events raised asynchronously, so the tests wait on a ManualResetEvent for at
 * most ten seconds. Disposing the returned listener through using stops the server.
 */
using System;
using System.Net;
using System.Text;
using System.Threading;
using Finanzmanager.WebUpdater;
using Xunit;

namespace Finanzmanager.Tests
{
    public class WebUpdaterTests
    {
        // Serves the version file on loopback for as long as the test runs.
        private static HttpListener Serve(string Content, out string Url)
        {
            // Random.Next excludes its upper bound, so the port lies between 20000 and 59999; if
            // that port is already taken, Start fails.
            int lPort = new Random().Next(20000, 60000);
            Url = $"http://127.0.0.1:{lPort}/";
            var lListener = new HttpListener();
            lListener.Prefixes.Add(Url);
            lListener.Start();
            // A background thread does not keep the test process alive after the listener stops.
            new Thread(() =>
            {
                try
                {
                    while (lListener.IsListening)
                    {
                        // Every request receives the same Content, which is why both the version
                        // file URL and the download URL are served by one listener.
                        var lContext = lListener.GetContext();
                        byte[] lBytes = Encoding.UTF8.GetBytes(Content);
                        lContext.Response.OutputStream.Write(lBytes, 0, lBytes.Length);
                        lContext.Response.Close();
                    }
                }
                catch (Exception) { }
            }) { IsBackground = true }.Start();
            return lListener;
        }

        /// <summary>
        /// The build URL is expected to be the Folder value, a slash, then the File value, as the
        /// BuildURL assertion below checks.
        /// </summary>
        private const string VersionFile =
            "<Update><Setup><Version>8.1.0.0</Version><Download><File>Setup.exe</File><Folder>http://127.0.0.1/builds</Folder></Download></Setup>" +
            "<Changelog><New><Item>Web-Sync</Item></New></Changelog><Notification><Warning>Bitte sichern</Warning></Notification></Update>";

        [Fact]
        public void FindsUpdateAndReportsNoneWhenCurrent()
        {
            using (Serve(VersionFile, out string lUrl))
            {
                var lUpdater = new Updater(new Version(8, 0, 0, 0)) { VersionFileURL = lUrl };
                Assert.Equal(Updater.SearchResult.Yes, lUpdater.SearchUpdate());
                Assert.Equal(new Version(8, 1, 0, 0), lUpdater.OnlineVersion);
                Assert.Equal("http://127.0.0.1/builds/Setup.exe", lUpdater.BuildURL);
                Assert.Equal("Web-Sync", Assert.Single(lUpdater.Changelog.New));

                var lCurrent = new Updater(new Version(8, 1, 0, 0)) { VersionFileURL = lUrl };
                // With equal versions, no update is reported.
                Assert.Equal(Updater.SearchResult.No, lCurrent.SearchUpdate());
            }
        }

        [Fact]
        public void CallerReportsFoundUpdateAndUnreachableServer()
        {
            using (Serve(VersionFile, out string lUrl))
            {
                var lFound = new ManualResetEvent(false);
                var lCaller = new UpdateCaller(new Updater(new Version(8, 0)) { VersionFileURL = lUrl });
                lCaller.UpdateFound += () => lFound.Set();
                // The check runs asynchronously, so the result is awaited through the event rather
                // than read directly.
                lCaller.Check4UpdateAsync();
                Assert.True(lFound.WaitOne(10000));
            }

            var lError = new ManualResetEvent(false);
            // Port 1 on loopback is expected to refuse the connection, which must surface as
            // ServerError.
            var lOffline = new UpdateCaller(new Updater(new Version(8, 0)) { VersionFileURL = "http://127.0.0.1:1/none.xml" });
            lOffline.ServerError += () => lError.Set();
            lOffline.Check4UpdateAsync();
            Assert.True(lError.WaitOne(10000));
        }

        [Fact]
        public void DownloadsTheBuildToTheTargetFile()
        {
            using (Serve("setup", out string lUrl))
            {
                // GetTempFileName creates an empty file, which the download must overwrite with
                // the served body.
                string lTarget = System.IO.Path.GetTempFileName();
                bool? lSuccess = null;
                var lDone = new ManualResetEvent(false);
                var lUpdater = new Updater(new Version(8, 0)) { BuildURL = lUrl + "Setup.exe" };
                lUpdater.DownloadFileCompleted += (o, Success) => { lSuccess = Success; lDone.Set(); };

                // The return value only says that the download started; success arrives later
                // through DownloadFileCompleted.
                Assert.True(lUpdater.DownloadBuildAsync(lTarget));
                Assert.True(lDone.WaitOne(10000));
                Assert.True(lSuccess);
                Assert.Equal("setup", System.IO.File.ReadAllText(lTarget));
            }
        }
    }
}
