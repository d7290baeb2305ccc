Imports System.Net
Imports System.Text
Imports System.Threading
Imports Xunit

Public Class WebUpdaterOldTests
    Private Const cVersionFile As String = "<?xml version=""1.0"" encoding=""utf-8""?><Update><Setup><Version>2.1.0.0</Version>" &
        "<Download><File>Setup.exe</File><Folder>http://127.0.0.1/setup</Folder></Download></Setup>" &
        "<Changelog><Bugfixes><Entry>Absturz behoben</Entry></Bugfixes></Changelog></Update>"

    <Fact>
    Public Sub FindsANewerVersionOnTheServer()
        Using lServer As New LoopbackServer(cVersionFile)
            Dim lUpdater As New Global.WebUpdater.Updater(New Version(2, 0, 0, 0))
            Assert.Equal("UpdateFound", Search(lUpdater, lServer.Url, lServer.Url & "version.xml"))
            Assert.Equal(New Version(2, 1, 0, 0), lUpdater.CurrentVersion)
            ' BuildURL joins the download folder and file name with a slash. That URL is only
            ' compared here, never requested.
            Assert.Equal("http://127.0.0.1/setup/Setup.exe", lUpdater.BuildURL)
            Assert.Contains("Absturz behoben", lUpdater.ChangeLog)
        End Using
    End Sub

    <Fact>
    Public Sub ReportsNoUpdateWhenCurrent()
        Using lServer As New LoopbackServer(cVersionFile)
            ' The installed version equals the offered one, which must count as no update.
            Dim lUpdater As New Global.WebUpdater.Updater(New Version(2, 1, 0, 0))
            Assert.Equal("NoUpdateFound", Search(lUpdater, lServer.Url, lServer.Url & "version.xml"))
        End Using
    End Sub

    <Fact>
    Public Sub ReportsServerErrorWhenTheCheckURLIsUnreachable()
        ' The port was free a moment ago and nothing listens on it, so the connection check fails
        ' and ServerError is expected.
        Dim lUrl = "http://127.0.0.1:" & FreePort() & "/"
        Assert.Equal("ServerError", Search(New Global.WebUpdater.Updater(New Version(1, 0)), lUrl, lUrl & "version.xml"))
    End Sub

    Private Shared Function Search(Updater As Global.WebUpdater.Updater, CheckUrl As String, VersionUrl As String) As String
        ' This writes the shared default settings, so it changes the check URL for every Updater
        ' created afterwards in the process.
        Global.WebUpdater.My.MySettings.Default.ConnectionCheckURL = CheckUrl
        Updater.VersionFileURL = VersionUrl
        Dim lCaller As New Global.WebUpdater.UpdateCaller(Updater)
        Dim lResult As String = Nothing
        ' The result events arrive on another thread, and the event lets this thread wait for the
        ' first one.
        Dim lDone As New ManualResetEvent(False)
        Dim lReport = Sub(Name As String)
                          lResult = Name
                          lDone.Set()
                      End Sub
        AddHandler lCaller.UpdateFound, Sub() lReport("UpdateFound")
        AddHandler lCaller.NoUpdateFound, Sub() lReport("NoUpdateFound")
        AddHandler lCaller.ServerError, Sub() lReport("ServerError")
        lCaller.Check4UpdateAsync(0)
        ' If no event arrives within 20 seconds the test fails instead of hanging.
        Assert.True(lDone.WaitOne(20000))
        Return lResult
    End Function

    Private Shared Function FreePort() As Integer
        ' Port 0 lets the OS pick a free port. The listener is stopped at once so the port can be
        ' reused.
        Dim lListener As New Sockets.TcpListener(IPAddress.Loopback, 0)
        lListener.Start()
        FreePort = CType(lListener.LocalEndpoint, IPEndPoint).Port
        lListener.Stop()
    End Function

    ''' <summary>Answers every request on 127.0.0.1 with the given text.</summary>
    Private NotInheritable Class LoopbackServer
        Implements IDisposable
        Private ReadOnly _Listener As New HttpListener
        ''' <summary>
        ''' Field initializers run before the constructor body, so Url already holds a port when
        ''' Prefixes.Add uses it.
        ''' </summary>
        Public ReadOnly Url As String = "http://127.0.0.1:" & FreePort() & "/"

        Public Sub New(Content As String)
            _Listener.Prefixes.Add(Url)
            _Listener.Start()
            ' The content is encoded once. A background thread does not keep the test process
            ' alive.
            Dim lThread As New Thread(Sub() Serve(Encoding.UTF8.GetBytes(Content))) With {.IsBackground = True}
            lThread.Start()
        End Sub

        Private Sub Serve(Content As Byte())
            Try
                Do
                    ' GetContext blocks until a request arrives. Every path, whether the check URL
                    ' or version.xml, gets the same bytes.
                    Dim lContext = _Listener.GetContext()
                    lContext.Response.OutputStream.Write(Content, 0, Content.Length)
                    lContext.Response.Close()
                Loop
            Catch ex As Exception
                ' the listener was closed
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Closing the listener makes the blocked GetContext throw, which ends the Serve loop
            ' through its Catch.
            _Listener.Close()
        End Sub
    End Class
End Class
