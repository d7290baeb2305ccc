Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media.Animation
Imports Finanzmanager.ViewModel

Namespace Finanzmanager.ViewModel.Usercontrols
    Public Class UpdatePage
        Inherits WorkspaceBase

        'Fields
        Private _StatusMessages As String = String.Empty
        Private _OnlineVersion As String = "0.0.0.0"
        Private _DownloadProgressValue As Integer = 0
        Private _DownloadProgressText As String = String.Empty
        ''' <summary>
        ''' GetRandomTempFile sets this path when a download starts. The download writes to it,
        ''' BtnInstall launches it, and DownloadComplete deletes it if the download fails.
        ''' </summary>
        Private _TmpFile As String = String.Empty
        Private _UpdateCaller As WebUpdater.UpdateCaller
        Private _Updater As WebUpdater.Updater
        ''' <summary>
        ''' These two flags back the CanExecute lambdas of the download and install commands. They
        ''' are plain fields, so a command picks up a new value only when its CanExecute is next
        ''' evaluated.
        ''' </summary>
        Private _CanDownload As Boolean = False
        Private _CanInstall As Boolean = False
        Private _ShowDownloadProgress As Boolean = False
        Private _IsNewVersionAvailable As Boolean = False

        ''' <summary>
        ''' Only the two search handlers set this. Unlike the other properties, it raises no change
        ''' notification.
        ''' </summary>
        Public Property IsNewVersionAvailable As Boolean
            Get
                Return _IsNewVersionAvailable
            End Get
            Set(value As Boolean)
                _IsNewVersionAvailable = value
            End Set
        End Property

        Public Sub New(Name As String)
            'Konstruktor mit Initialisierung der Basisklasse
            MyBase.New(Name)

            ' Im Konstruktor werden alle benötigten Befehle erzeugt und der Liste hinzugefügt.
            CreateCommands()

            'init updater
            _Updater = New WebUpdater.Updater(My.Application.Info.Version) With {.VersionFileUrl = "https://www.sybetro.example/downloads/finanzmanager/newest/Version.xml",
                                                                            .UpdateCounterFile = "https://www.sybetro.example/downloads/finanzmanager/updatecounter.php",
                                                                            .UseDownloadCounterFile = True}
            ' The caller wraps the same Updater instance whose events are hooked below. The
            ' handlers read OnlineVersion and Changelog from that one object, and downloads also
            ' run on it.
            _UpdateCaller = New WebUpdater.UpdateCaller(_Updater, False)

            'add event handlers
            AddHandler _UpdateCaller.UpdateFound, AddressOf UpdateAvailableHandler
            ' The found and not-found handlers each raise UpdateSearchFinished, so a search
            ' started by RunSearch gets that event for either of these two outcomes.
            AddHandler _UpdateCaller.NoUpdateFound, AddressOf NoUpdateFoundHandler
            AddHandler _Updater.DownloadProgressChanged, AddressOf DownloadProgress_Changed
            AddHandler _Updater.DownloadFileCompleted, AddressOf DownloadComplete
        End Sub

#Region "Events"
        ''' <summary>
        ''' Raised inside the dispatcher callback, so subscribers run on the UI thread and see
        ''' IsNewVersionAvailable already set for this search.
        ''' </summary>
        Public Event UpdateSearchFinished(sender As Object, e As CustomTypes.EventArgs)
#End Region

#Region "Properties"
        Public Property StatusMessages As String
            Get
                Return _StatusMessages
            End Get
            Set(value As String)
                _StatusMessages = value
                OnPropertyChanged("StatusMessages")
            End Set
        End Property

        Public Property OnlineVersion As String
            Get
                Return _OnlineVersion
            End Get
            Set(value As String)
                _OnlineVersion = value
                OnPropertyChanged("OnlineVersion")
            End Set
        End Property

        ''' <summary>
        ''' Read straight from the running application's version, so it needs no backing field and
        ''' never changes.
        ''' </summary>
        Public ReadOnly Property InstalledVersion As String
            Get
                Return My.Application.Info.Version.ToString
            End Get
        End Property

        Public Property DownloadProgressValue As Integer
            Get
                Return _DownloadProgressValue
            End Get
            Set(value As Integer)
                _DownloadProgressValue = value
                OnPropertyChanged("DownloadProgressValue")
            End Set
        End Property

        Public Property DownloadProgressText As String
            Get
                Return _DownloadProgressText
            End Get
            Set(value As String)
                _DownloadProgressText = value
                OnPropertyChanged("DownloadProgressText")
            End Set
        End Property

        Public Property ShowDownloadProgress As Boolean
            Get
                Return _ShowDownloadProgress
            End Get
            Set(value As Boolean)
                _ShowDownloadProgress = value
                OnPropertyChanged("ShowDownloadProgress")
            End Set
        End Property

        Private _Changelog As WebUpdater.Model.Changelog
        Public Property Changelog As WebUpdater.Model.Changelog
            Get
                Return _Changelog
            End Get
            Set(value As WebUpdater.Model.Changelog)
                _Changelog = value
                OnPropertyChanged("Changelog")
            End Set
        End Property
#End Region

#Region "Methods"
        ''' <summary>
        ''' Both commands route to CommandFired, which tells them apart by the string it receives,
        ''' so these keys must match its Case labels. The button captions come from lng with German
        ''' fallbacks.
        ''' </summary>
        Private Sub CreateCommands()
            'Liste aufräumen
            Commands.Clear()
            AttachedCommands.Clear()

            'Befehle erzeugen und der Liste hinzufügen
            Commands.Add("BtnDownload", New CustomTypes.Command("BtnDownload", lng.GetValue("UpdatePage", "BtnDownload", "Herunterladen"), New CustomTypes.RelayCommand(AddressOf CommandFired, Function() _CanDownload, True)))
            Commands.Add("BtnInstall", New CustomTypes.Command("BtnInstall", lng.GetValue("UpdatePage", "BtnInstall", "Installieren"), New CustomTypes.RelayCommand(AddressOf CommandFired, Function() _CanInstall, True)))
        End Sub

        ''' <summary>
        ''' A Nothing parameter is ignored. Any string other than the two keys falls through the
        ''' Select and does nothing.
        ''' </summary>
        Private Sub CommandFired(sender As Object)
            If IsNothing(sender) Then Exit Sub
            Select Case CStr(sender)
                Case "BtnDownload"
                    ' A fresh temp path is chosen for each download. Download is disabled until
                    ' DownloadComplete enables it again.
                    ShowDownloadProgress = True
                    _TmpFile = GetRandomTempFile()
                    _Updater.DownloadBuildAsync(_TmpFile)
                    _CanDownload = False
                Case "BtnInstall"
                    Dim sysProcess As New Process
                    With sysProcess
                        ' The downloaded file is started through the shell with "/silent". The
                        ' application then shuts down at once, without waiting for the installer.
                        .StartInfo = New ProcessStartInfo With {.Arguments = "/silent",
                                                                .UseShellExecute = True,
                                                                .FileName = _TmpFile}
                        .Start()
                    End With
                    My.Application.Shutdown()
            End Select
        End Sub

        ''' <summary>
        ''' Clears the command flags and the visible status before a new search.
        ''' IsNewVersionAvailable, Changelog and the progress value/text are left as they were.
        ''' </summary>
        Private Sub ResetControls()
            _CanDownload = False
            _CanInstall = False
            OnlineVersion = "0.0.0.0"
            StatusMessages = String.Empty
            ShowDownloadProgress = False
        End Sub

        Private Function GetRandomTempFile() As String
            ' The fixed name is tried first. For example, if the extension is ".exe", this gives
            ' the temp folder plus "FinanzmanagerV8-Setup.exe", so repeated downloads reuse one
            ' file.
            Dim TmpName As String = System.IO.Path.GetTempPath + "FinanzmanagerV8-Setup" + _Updater.BuildFileExtention
            'Delete the file if possible, so we can keep the temp directory clean.
            If IO.File.Exists(TmpName) Then
                Try
                    IO.File.Delete(TmpName)
                Catch ex As Exception
                    'Do nothing, the file will be overwritten in the next step or just stays there
                End Try
                'If the file wasn't deleted, fall back to random name
                If IO.File.Exists(TmpName) Then
                    ' Reached only when a stale file exists and could not be deleted, for example
                    ' because it is locked. Random names are drawn until one does not exist yet.
                    Do
                        TmpName = System.IO.Path.GetTempPath + System.IO.Path.GetRandomFileName() + _Updater.BuildFileExtention
                    Loop While IO.File.Exists(TmpName)
                End If
            End If
            Return TmpName
        End Function

#Region "Eventhandlers"
        Private Sub DownloadProgress_Changed(sender As Object, e As Net.DownloadProgressChangedEventArgs)
            ' For example, a ProgressPercentage of 42 sets the bar value to 42 and the text to
            ' "42%".
            DownloadProgressValue = e.ProgressPercentage
            DownloadProgressText = e.ProgressPercentage.ToString & "%"
        End Sub

        ''' <summary>
        ''' On success, install is enabled. In both cases download is re-enabled and the progress
        ''' bar hidden, so the user can download again. A failed download has its partial file
        ''' removed, and any deletion error is swallowed.
        ''' </summary>
        Private Sub DownloadComplete(sender As Object, success As Boolean)
            If success = True Then
                _CanInstall = True
            Else
                'Remove the trash
                Try
                    System.IO.File.Delete(_TmpFile)
                Catch ex As Exception
                    'If some error occured, just go on without deleting the trash.
                End Try
                MsgBox(lng.GetValue("UpdatePage", "MessageDownloadError", "Die Datei konnte nicht heruntergeladen werden. Bitte versuchen Sie es zu einem späteren Zeitpunkt noch einmal."), MsgBoxStyle.Information)
            End If
            _CanDownload = True
            ShowDownloadProgress = False
        End Sub

        Private Sub UpdateAvailableHandler()
            ' Dispatcher.Invoke runs the body synchronously on the UI thread, so bound properties
            ' change there even when the caller raises the event from another thread.
            Application.Current.Dispatcher.Invoke(Sub()
                                                      IsNewVersionAvailable = True
                                                      OnlineVersion = _Updater.OnlineVersion.ToString
                                                      ' The localized text contains "#Placeholder#", which
                                                      ' is replaced by the product name. Download becomes
                                                      ' possible only in this branch, never after a
                                                      ' not-found result.
                                                      StatusMessages = Classes.Functions.Common.ReplaceString(lng.GetValue("UpdatePage", "MessageNewerVersion", "Eine neuere Version von #Placeholder# steht zur Verfügung."), "#Placeholder#", My.Application.Info.ProductName)
                                                      Changelog = _Updater.Changelog
                                                      _CanDownload = True
                                                      RaiseEvent UpdateSearchFinished(Me, New CustomTypes.EventArgs())
                                                  End Sub)
        End Sub

        Private Sub NoUpdateFoundHandler()
            Application.Current.Dispatcher.Invoke(Sub()
                                                      ' Only the flag is set here. OnlineVersion and
                                                      ' StatusMessages keep the values ResetControls gave
                                                      ' them.
                                                      IsNewVersionAvailable = False
                                                      RaiseEvent UpdateSearchFinished(Me, New CustomTypes.EventArgs())
                                                  End Sub)
        End Sub
#End Region

#End Region

#Region "Public methods"
        Public Sub RunSearch(Optional Delay As Integer = 0)
            ' ResetControls runs first, so a second search starts from cleared state.
            ' Abort_Operation is set back to False before the check starts with the given Delay.
            ResetControls()
            _UpdateCaller.Abort_Operation = False
            _UpdateCaller.Check4UpdateAsync(Delay)
        End Sub
#End Region

#Region "Interface methods"
        ''' <summary>
        ''' The body is empty, so switching to this view starts no search. Searches begin only
        ''' through RunSearch.
        ''' </summary>
        Public Overrides Sub isSwitchToView()
        End Sub
#End Region

    End Class
End Namespace
