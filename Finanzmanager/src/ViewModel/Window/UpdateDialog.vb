Imports System.Windows
Imports Microsoft.Practices.Unity

Namespace Finanzmanager.ViewModel.Window
''' <summary>
''' Viewmodel für den Update-Dialog
''' </summary>
Public Class UpdateDialog
    Inherits Base.ViewModelBase

#Region "Variablendeklaration"
    ''' <summary>
    ''' Status text shown in the dialog. It is replaced at each step of the search, download and
    ''' install sequence.
    ''' </summary>
    Private _Meldung As String = String.Empty
    Private _UpdateNews As String = String.Empty
    Private _ServerVersion As String = String.Empty
    ''' <summary>
    ''' Describes the multi-purpose button through the keys Text, Tag and Visibility. It starts
    ''' hidden with an empty tag. Later states swap in a new dictionary whose Tag is "CmdDownload"
    ''' or "CmdInstall", and CommandFired dispatches on those strings.
    ''' </summary>
    Private _CmdOkInstValues As New Dictionary(Of String, Object) From {{"Text", ""}, {"Tag", ""}, {"Visibility", Visibility.Hidden}}
    Private _EarthGifVisible As Visibility = Visibility.Hidden
    Private _ProgressBarVisible As Visibility = Visibility.Hidden
    Private _Progress As Integer = 0
    ''' <summary>
    ''' Path of the downloaded build. It is set when a download starts, and it is executed on
    ''' install or deleted on close and on a failed download.
    ''' </summary>
    Private _TmpFile As String = String.Empty
    Private _ProgressText As String = String.Empty
    ''' <summary>
    ''' Both updater objects are declared WithEvents. The Handles clauses below bind the UPC events
    ''' to this class, while the UPD download events are wired by hand in CommandFired.
    ''' </summary>
    Private WithEvents UPD As New Global.WebUpdater.Updater(My.Application.Info.Version)
    Private WithEvents UPC As New Global.WebUpdater.UpdateCaller(UPD, False)
    ''' <summary>
    ''' Resolved from the container during field initialisation. That runs after the base
    ''' constructor, so the constructor body can already read the URLs and FTP settings from it.
    ''' </summary>
    Private UPClass As PrivateTypes.Class.UpdateInfos = IUContainer.Resolve(Of PrivateTypes.Class.UpdateInfos)()

    ''' <summary>
    ''' Gibt an, ob die Schaltflächen im Dialog ausgeführt werden können
    ''' </summary>
    Public Property CanExecuteCmd As Boolean = True

#End Region

#Region "Konstruktor"
    Sub New(ByVal Container As Microsoft.Practices.Unity.IUnityContainer, ByVal Name As String)
        MyBase.New(Container, Name)
        CreateCommands()
        ' The localized text carries a #Placeholder# token, which is replaced by the product name
        ' before display.
        Meldung = Funktionen.Allgemeines.ReplaceString(lng.GetValue("UpdateDialog", "MessageInitial", "Klicken Sie auf die Schaltfläche ''Nach Updates suchen'' um nach Updates für #Placeholder# zu suchen."), "#Placeholder#", My.Application.Info.ProductName)
        With UPD
            .VersionFileURL = UPClass.VersionUrl
            .DownloadCounterFile = UPClass.DownloadCounter
            .FTPFile = UPClass.DownloadCounterFTP
            .FTPUsername = UPClass.FTPUsername
            .FTPUserpassword = UPClass.FTPPassword
            ' Tells the updater to use the counter file configured just above, reached through the
            ' FTP settings from UPClass.
            .UseDownloadCounterFile = True
        End With
    End Sub
#End Region


    ''' <summary>
    ''' Heinweis, wenn nach Updates gesucht wird
    ''' </summary>
    Public Property Meldung() As String
        Get
            Return _Meldung
        End Get
        Set(ByVal value As String)
            _Meldung = value
            OnPropertyChanged("Meldung")
        End Set
    End Property

    ''' <summary>
    ''' Enthält das Änderungsprotokoll der Version auf dem Server
    ''' </summary>
    Public Property UpdateNews() As String
        Get
            Return _UpdateNews
        End Get
        Set(ByVal value As String)
            _UpdateNews = value
            OnPropertyChanged("UpdateNews")
        End Set
    End Property

    ''' <summary>
    '''  Die Version, die auf dem Server verfügbar ist
    ''' </summary>
    Public Property ServerVersion() As String
        Get
            Return _ServerVersion
        End Get
        Set(ByVal value As String)
            _ServerVersion = value
            OnPropertyChanged("ServerVersion")
        End Set
    End Property

    ''' <summary>
    '''  Die Version des Programms, welches derzeit ausgeführt wird
    ''' </summary>
    Public ReadOnly Property InstalledVersion() As String
        Get
            Return My.Application.Info.Version.ToString
        End Get
    End Property

    ''' <summary>
    '''  Werte für die Schaltfläche, die je nach Dialog-Status Installieren, Downloaden o.Ä. ausführt
    ''' </summary>
    Public Property CmdOkInstValues() As Dictionary(Of String, Object)
        Get
            Return _CmdOkInstValues
        End Get
        Set(ByVal value As Dictionary(Of String, Object))
            _CmdOkInstValues = value
            OnPropertyChanged("CmdOkInstValues")
        End Set
    End Property

    ''' <summary>
    ''' Gibt an, ob die animierte Erdkugel, die für den Update-Check sichtbar ist
    ''' </summary>
    Public Property EarthGifVisible() As Visibility
        Get
            Return _EarthGifVisible
        End Get
        Set(ByVal value As Visibility)
            _EarthGifVisible = value
            OnPropertyChanged("EarthGifVisible")
        End Set
    End Property

    ''' <summary>
    ''' Gibt an, ob die ProgressBar, in der der Fortschritt des Downloads angezeigt wird, sichtbar ist
    ''' </summary>
    Public Property ProgressBarVisible() As Visibility
        Get
            Return _ProgressBarVisible
        End Get
        Set(ByVal value As Visibility)
            _ProgressBarVisible = value
            OnPropertyChanged("ProgressBarVisible")
        End Set
    End Property

    ''' <summary>
    ''' Die Fortschrittsanzeige des Downloads
    ''' </summary>
    Public Property Progress() As Integer
        Get
            Return _Progress
        End Get
        Set(ByVal value As Integer)
            _Progress = value
            OnPropertyChanged("Progress")
        End Set
    End Property

    ''' <summary>
    ''' Text Prozentwert des Downloads
    ''' </summary>
    Public Property ProgressText() As String
        Get
            Return _ProgressText
        End Get
        Set(ByVal value As String)
            _ProgressText = value
            OnPropertyChanged("ProgressText")
        End Set
    End Property

    ''' <summary>
    ''' Die Commands im Update-Dialog anlegen
    ''' </summary>
    Private Sub CreateCommands()
        ' The method runs again after every state change. The previous entries are cleared first,
        ' so the three keys can be added again.
        _Commands.Clear()

        'Commands anlegen
        Dim CmdMain As Action(Of Object) = AddressOf CommandFired

        'CmdClose anlegen
        _Commands.Add("CmdClose",
                      New PrivateTypes.Class.Command("CmdClose",
                                                      lng.GetValue("Global", "CmdClose", "Beenden"),
                                                      New Special.RelayCommand(CmdMain, Function() CanExecuteCmd)))

        'CmdSearch anlegen
        _Commands.Add("CmdSearch",
                      New PrivateTypes.Class.Command("CmdSearch",
                                                      lng.GetValue("UpdateDialog", "CmdSearch", "Nach Updates suchen"),
                                                      New Special.RelayCommand(CmdMain, Function() CanExecuteCmd)))

        'CmdOkInst anlegen
        _Commands.Add("CmdOkInst",
                      New PrivateTypes.Class.Command("CmdOkInst",
                                                      "CmdOkInst",
                                                      New Special.RelayCommand(CmdMain, Function() CanExecuteCmd)))

        ' Raising the Commands change makes the view pick up the rebuilt command objects, which
        ' were created with the current CanExecuteCmd state.
        OnPropertyChanged("Commands")
    End Sub

    ''' <summary>
    ''' Die richtige Funktion aufrufen, je nach dem welcher Button angeklickt wurde
    ''' </summary>
    ''' <param name="CommandTag">Klassifikation des Commands</param>
    Private Sub CommandFired(ByVal CommandTag As Object)
        ' A command fired without a parameter is ignored.
        If IsNothing(CommandTag) Then Exit Sub
        Dim type As String = CStr(CommandTag)

        Select Case type
            Case "CmdClose"
                Dim ex As Exception
                ' The view is closed first. Any leftover download is then deleted, and failures
                ' while deleting are swallowed so closing still succeeds.
                CloseView = True
                Try
                    If IO.File.Exists(_TmpFile) Then IO.File.Delete(_TmpFile)
                Catch ex
                End Try
            Case "CmdSearch"
                SearchForUpdate()
            Case "CmdDownload"
                ' The download path shows the progress bar and locks all buttons until
                ' DownloadComplete sets CanExecuteCmd back to True.
                ProgressBarVisible = Visibility.Visible
                CanExecuteCmd = False
                ' Removing the handlers before adding them keeps only one subscription each when
                ' the user downloads more than once. Otherwise DownloadComplete and the progress
                ' handler would run once per earlier attempt.
                RemoveHandler UPD.DownloadFileCompleted, AddressOf DownloadComplete
                RemoveHandler UPD.DownloadProgressChanged, AddressOf DownloadProgressChanged
                AddHandler UPD.DownloadFileCompleted, AddressOf DownloadComplete
                AddHandler UPD.DownloadProgressChanged, AddressOf DownloadProgressChanged
                Me.Progress = 0
                Meldung = lng.GetValue("UpdateDialog", "MessageLoading", "Das Update wird heruntergeladen.")
                ' The file name is a random temp path that did not exist yet, with the build's
                ' file extension appended.
                _TmpFile = GetRandomTempFile() & _UPD.BuildFileExtention
                UPD.DownloadBuildAsync(_TmpFile)
            Case "CmdInstall"
                ' Starts the downloaded file as a process and then shuts the application down, as
                ' the install message asks the user to accept.
                System.Diagnostics.Process.Start(_TmpFile)
                My.Application.Shutdown()
        End Select
    End Sub


#Region "Update-Funktionen"

    ''' <summary>
    ''' Nach Updates suchen
    ''' </summary>
    ''' <returns>Boolean</returns>
    Private Function SearchForUpdate() As Boolean
        ' Returns True as soon as the asynchronous check has started, not when an update was
        ' found. The result arrives later through the NoUpdateFound, UpdateFound or ServerError
        ' events of UPC.
        Try
            AnischtZurücksetzen()
            EarthGifVisible = Visibility.Visible
            Meldung = Funktionen.Allgemeines.ReplaceString(lng.GetValue("UpdateDialog", "MessageSearch", "Es wird nach einer neuen Version für #Placeholder# gesucht."), "#Placeholder#", My.Application.Info.ProductName)
            ' Clears any earlier abort flag so a repeated search is not cancelled straight away.
            UPC.Abort_Operation = False
            UPC.Check4UpdateAsync(1500)
            ' The buttons stay locked until one of the three result handlers sets CanExecuteCmd
            ' back to True.
            CanExecuteCmd = False
            Return True
        Catch ex As System.Exception
            ' Errors go to the application's global handler, and the dialog reports False.
            ' CommandFired does not use this return value.
            Application.GlobalExceptionHandler(Funktionen.Allgemeines.CreateNewException("Function[SearchForUpdate]", ex))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Displayansicht zurücksetzen
    ''' </summary>
    Private Sub AnischtZurücksetzen()
        ' Resets the dialog to its initial look: the animation and progress bar are hidden and the
        ' texts and version are blank.
        EarthGifVisible = Visibility.Hidden
        ProgressBarVisible = Visibility.Hidden
        Meldung = String.Empty
        UpdateNews = String.Empty
        ServerVersion = String.Empty
        ' A new dictionary is assigned instead of changing the existing one, so the property
        ' setter runs and raises the change notification for the button.
        CmdOkInstValues = New Dictionary(Of String, Object) From {{"Text", ""}, {"Tag", ""}, {"Visibility", Visibility.Hidden}}
    End Sub

    ''' <summary>
    ''' Ereignishandler, falls kein neues Update verfügbar ist
    ''' </summary>
    Private Sub NoUpdateAvailableHandler() Handles UPC.NoUpdateFound
        ' The update check may report from another thread, so the reaction is invoked
        ' synchronously on the application's dispatcher. The bound properties therefore change on
        ' the UI thread.
        Dim _updateNoUpdateAvailable As New CallBack(AddressOf NoUpdateFound)
        CType(System.Windows.Application.Current, System.Windows.Threading.DispatcherObject).Dispatcher().Invoke(_updateNoUpdateAvailable)
    End Sub

    ''' <summary>
    ''' Ereignishandler, falls ein Update auf den Server gefunden wurde
    ''' </summary>
    Private Sub UpdateAvailableHandler() Handles UPC.UpdateFound
        ' Same marshalling as above, for the case that a newer version was found.
        Dim _updateUpdateAvailable As New CallBack(AddressOf UpdateFound)
        CType(System.Windows.Application.Current, System.Windows.Threading.DispatcherObject).Dispatcher().Invoke(_updateUpdateAvailable)
    End Sub

    ''' <summary>
    ''' Ereignishandler, falls der Update-Server nicht zu erreichen war
    ''' </summary>
    Private Sub ServerAvailableHandler() Handles UPC.ServerError
        ' Same marshalling as above, for the case that the server could not be reached.
        Dim _updateServerAvailable As New CallBack(AddressOf ServerError)
        CType(System.Windows.Application.Current, System.Windows.Threading.DispatcherObject).Dispatcher().Invoke(_updateServerAvailable)
    End Sub

    ''' <summary>
    ''' Schaltflächen anpassen wenn ein Update gefunden wurde
    ''' </summary>
    Private Sub UpdateFound()
        EarthGifVisible = Visibility.Hidden
        Me.Progress = 0
        CanExecuteCmd = True
        ' Shows the multi-purpose button as "Herunterladen" with the tag CmdDownload, so the next
        ' click starts the download branch in CommandFired.
        CmdOkInstValues = New Dictionary(Of String, Object) From {{"Text", lng.GetValue("UpdateDialog", "CmdOkInstInst", "Herunterladen")}, {"Tag", "CmdDownload"}, {"Visibility", Visibility.Visible}}
        ' The server version is shown next to InstalledVersion so the user can compare the two.
        ServerVersion = UPD.CurrentVersion.ToString
        Meldung = Funktionen.Allgemeines.ReplaceString(lng.GetValue("UpdateDialog", "MessageNewerVersion", "Eine neuere Version von #Placeholder# steht zur Verfügung. Klicken Sie auf die Schaltfläche 'Herunterladen' um das Update herunterzuladen und zu installieren."), "#Placeholder#", My.Application.Info.ProductName)
        ' The change log text comes from the updater and is shown alongside the version.
        UpdateNews = UPD.ChangeLog
        CreateCommands()
    End Sub

    ''' <summary>
    ''' Aktionen ausführen, wenn kein Update verfügbar
    ''' </summary>
    Private Sub NoUpdateFound()
        ' Resets the dialog, so the multi-purpose button stays hidden. The server version is still
        ' filled in afterwards to show what was compared.
        AnischtZurücksetzen()
        CanExecuteCmd = True
        Meldung = lng.GetValue("UpdateDialog", "MessageNoNewVersion", "Es ist keine neue Version verfügbar.")
        ServerVersion = UPD.CurrentVersion.ToString
        CreateCommands()
    End Sub

    ''' <summary>
    ''' Aktionen ausführen, wenn der Update-Server nicht erreichbar
    ''' </summary>
    Private Sub ServerError()
        ' After the reset ServerVersion stays empty, because no version could be read from the
        ' server.
        AnischtZurücksetzen()
        CanExecuteCmd = True
        Meldung = lng.GetValue("UpdateDialog", "MessageServerError", "Der Update-Server konnte nicht erreicht werden. Bitte versuchen Sie es später noch einmal.")
        CreateCommands()
    End Sub

    ''' <summary>
    ''' Fortschrittsanzeige für den Download
    ''' </summary>
    ''' <param name="sender">Caller</param>
    ''' <param name="e">Eventargs</param>
    Private Sub DownloadProgressChanged(ByVal sender As Object, ByVal e As System.Net.DownloadProgressChangedEventArgs)
        ' The percentage is passed through unchanged. For example, 42 gives Progress 42 and
        ' ProgressText "42%".
        Me.Progress = e.ProgressPercentage
        Me.ProgressText = e.ProgressPercentage.ToString & "%"
    End Sub

    ''' <summary>
    ''' Aktionen ausführen, wenn der Download abgeschlossen ist
    ''' </summary>
    ''' <param name="sender">aufrufendes Objekt</param>
    ''' <param name="success">Boolean</param>
    Private Sub DownloadComplete(ByVal sender As Object, ByVal success As Boolean)
        ' The buttons are unlocked on both outcomes, success and failure.
        CanExecuteCmd = True
        If success Then
            ' On success the same button turns into "Installieren" with the tag CmdInstall, so the
            ' next click runs the downloaded file.
            CmdOkInstValues = New Dictionary(Of String, Object) From {{"Text", lng.GetValue("UpdateDialog", "CmdOkInstOk", "Installieren")}, {"Tag", "CmdInstall"}, {"Visibility", Visibility.Visible}}
            Meldung = Funktionen.Allgemeines.ReplaceString(lng.GetValue("UpdateDialog", "MessageInstall", "Um das Update zu installieren muss #Placeholder# beendet werden. Klicken Sie auf 'Installieren' um die Installation zu beginnen."), "#Placeholder#", My.Application.Info.ProductName)
        Else
            Try
                ' On failure the message appears both as a dialog box and in the status text. The
                ' button keeps its CmdDownload tag, so the user can start the download again.
                MsgBox(lng.GetValue("UpdateDialog", "MessageDownloadError", "Die Datei konnte nicht heruntergeladen werden. Bitte versuchen Sie es zu einem späteren Zeitpunkt noch einmal."), MsgBoxStyle.Information)
                Meldung = lng.GetValue("UpdateDialog", "MessageDownloadError", "Die Datei konnte nicht heruntergeladen werden. Bitte versuchen Sie es zu einem späteren Zeitpunkt noch einmal.")
                ' Removes the partial download. An exception here, or from the lines above in this
                ' block, is ignored.
                IO.File.Delete(_TmpFile)
            Catch ex As Exception
                'nichts weiter tun
            End Try
        End If

        CreateCommands()
    End Sub

    ''' <summary>
    ''' Zufällige Zeichenfolge erzeugen
    ''' </summary>
    Private Function GetRandomTempFile() As String
        ' Builds a random name inside the system temp folder and repeats until no file with that
        ' path exists. The function name itself serves as the return variable.
        Do
            GetRandomTempFile = IO.Path.GetTempPath() + IO.Path.GetRandomFileName()
        Loop While IO.File.Exists(GetRandomTempFile)
    End Function

    ''' <summary>
    ''' Parameterless delegate used to hand UpdateFound, NoUpdateFound and ServerError to the
    ''' dispatcher.
    ''' </summary>
    Private Delegate Sub CallBack()
#End Region
End Class
End Namespace
