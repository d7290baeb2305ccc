Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.Net
Imports System.IO
Imports System.ComponentModel
Imports System.Xml

Public Class Updater

#Region "Variablendeklaration"

    Public Enum SearchResult
        No = 0 'In Searchresult steht ein Nein
        Yes = 1 'In Searchresult steht ein Ja
        Err = 3 'Fehler bei der Suche. Internetverbindungsproblem


    End Enum

    Private WithEvents _WebClient As WebClient
    Private _Delay As Integer = 0
    Private _CurrentVersion As Version 'Installierte Version der Upgrade-Datei
    Private _InstalledVersion As Version 'Installierte Version der zu aktualisierenden Datei
    Private _ApplicationToCheck As String 'Anzeigename der zu aktualisierenden Anwendung
    Private _BuildURL As String 'URL zur kompletten aktuellen Version
    Private _Zielverzeichnis As String 'Verzeichnis wo die aktuelle Version hin soll
    Private _VersionFileURL As String 'URL zur Version-File
    Private _FilesFrom As ArrayList 'Liste mit FILE Dateien die beim Start aus dem TEMP Verzeichnis ins Programmverzeichnis kopiert werden müssen
    Private _FilesTo As ArrayList 'Liste mit FILE Dateien die beim Start vom Programmverzeichnis ins TEMP Verzeichnis kopiert werden müssen
    Private _DownloadCounterFile As String
    Private _UseCounterFile As Boolean
    Private _FTPUsername As String
    Private _FTPUserpassword As String
    Private _FTPFile As String

    Public Event DownloadProgressChanged(ByVal sender As Object, ByVal e As DownloadProgressChangedEventArgs)
    Public Event DownloadFileCompleted(ByVal sender As Object, ByVal success As Boolean)

#End Region

    Public Sub New(ByVal CurrentAppVersion As Version)
        _InstalledVersion = CurrentAppVersion
    End Sub

#Region "Eigenschaften"

    ' Neue Eigenschaften 2011.09.15
    Private _ChangeLog As String
    Private _SetupFolder As String
    Private _SetupFile As String


    ''' <summary>
    ''' Ruft den Namen der Datei ab oder legt diesen fest, die heruntergeladen werden soll.
    ''' </summary>
    Public ReadOnly Property BuildFileName As String
        Get
            Dim s() As String = _BuildURL.Split("/")
            Dim out As String = s(s.GetUpperBound(0))
            Return out
        End Get

    End Property


    ''' <summary>
    ''' Ruft die Dateiendung der Downloaddatei ab.
    ''' </summary>
    Public ReadOnly Property BuildFileExtention As String
        Get
            Dim s() As String = BuildFileName.Split(".")
            Return "." & s(s.GetUpperBound(0))
        End Get
    End Property


    Public Property VersionFileURL() As String
        Get
            VersionFileURL = _VersionFileURL
        End Get
        Set(ByVal Value As String)
            _VersionFileURL = Value
        End Set
    End Property


    ''' <summary>
    ''' Ruft des Zielverzeichnis des Updater ab oder legt dieses fest. 
    ''' Das ist das Verzeichnis was aktualisiert werden soll.
    ''' </summary>
    Public Property Zielverzeichnis() As String
        Get
            Zielverzeichnis = _Zielverzeichnis
        End Get
        Set(ByVal Value As String)
            _Zielverzeichnis = Value
        End Set
    End Property

    ''' <summary>
    ''' Ruft die aktuelle Version ab oder legt diese fest.
    ''' </summary>
    Public Property CurrentVersion() As Version
        Get
            CurrentVersion = _CurrentVersion
        End Get
        Set(ByVal Value As Version)
            _CurrentVersion = Value
        End Set
    End Property

    ''' <summary>
    ''' Ruft die installierte Version ab oder legt diese fest.
    ''' </summary>
    Public Property InstalledVersion() As Version
        Get
            InstalledVersion = _InstalledVersion
        End Get
        Set(ByVal Value As Version)
            _InstalledVersion = Value
        End Set
    End Property

    ''' <summary>
    ''' Liest ein, ob der WebClient beschäftigt ist. 
    ''' WebClient ist beschäftigt, wenn eine Dateioperation durchgeführt wird.
    ''' </summary>
    Public ReadOnly Property IsBusy() As Boolean
        Get
            IsBusy = Not _WebClient Is Nothing AndAlso _WebClient.IsBusy
        End Get
    End Property


    ''' <summary>
    ''' Ruft eine verzögerung ab oder legt diese fest. Angabe in Millisekunden.
    ''' </summary>
    ''' <remarks>Wird diese Eigenschaft als Parameter übergeben, wartet das Programm bei der Suche nach der Datei sowie nach einem Reboot so lange bis 
    ''' die Datei gefunden wird.</remarks>
    Public Property Delay() As Integer
        Get
            Delay = _Delay
        End Get
        Set(ByVal Value As Integer)
            _Delay = Value
        End Set
    End Property

    ''' <summary>
    ''' Ruft die URL zur aktuellen Version ab oder legt diese fest.
    ''' </summary>
    ''' <remarks>http://www.server.example/Service-Release1-Run.zip</remarks> 
    Public Property BuildURL() As String
        Get
            BuildURL = _BuildURL
        End Get
        Set(ByVal Value As String)
            _BuildURL = Value
        End Set
    End Property

    ''' <summary>
    ''' Ruft ein ArrayList ab oder legt dieses fest. Dieses ArrayList enthält Dateien, 
    ''' die von Ihrem Zielverzeichnis ins Updater-Verzeichnis kopiert werden sollen.
    ''' </summary>
    Public Property FilesToCopyFrom() As ArrayList
        Get
            FilesToCopyFrom = _FilesFrom
        End Get
        Set(ByVal Value As ArrayList)
            _FilesFrom = Value
        End Set
    End Property

    ''' <summary>
    ''' Ruft ein ArrayList ab oder legt dieses fest. Dieses ArrayList enthält Dateien, 
    ''' die von Update-Verzeichnis ins Zielverzeichnis kopiert werden sollen.
    ''' </summary>
    Public Property FilesToCopyTo() As ArrayList
        Get
            FilesToCopyTo = _FilesTo
        End Get
        Set(ByVal Value As ArrayList)
            _FilesTo = Value
        End Set
    End Property

    ''' <summary>
    ''' Gibt den Pfad zur Downloadzählerdatei an.
    ''' </summary>
    ''' <remarks>Datei muss vorhanden sein. zB http://www.firma.example/temp/version.txt</remarks>
    Public Property DownloadCounterFile() As String
        Get
            DownloadCounterFile = _DownloadCounterFile
        End Get
        Set(ByVal Value As String)
            _DownloadCounterFile = Value
        End Set
    End Property

    ''' <summary>
    ''' Soll eine Datei importiert werden um die Anzahl der Downloads zu erhöhen.
    ''' </summary>
    Public Property UseDownloadCounterFile() As Boolean
        Get
            UseDownloadCounterFile = _UseCounterFile
        End Get
        Set(ByVal Value As Boolean)
            _UseCounterFile = Value
        End Set
    End Property


#Region "Options für direktuploaden der Counterdatei"

    Public Property FTPUsername() As String
        Get
            FTPUsername = _FTPUsername
        End Get
        Set(ByVal Value As String)
            _FTPUsername = Value
        End Set
    End Property
    Public Property FTPUserpassword() As String
        Get
            FTPUserpassword = _FTPUserpassword
        End Get
        Set(ByVal Value As String)
            _FTPUserpassword = Value
        End Set
    End Property
    Public Property FTPFile() As String
        Get
            FTPFile = _FTPFile
        End Get
        Set(ByVal Value As String)
            _FTPFile = Value
        End Set
    End Property

#End Region


    ''' <summary>
    ''' Ruft den Changelogtext ab oder legt diesen fest.
    ''' </summary>
    Public Property ChangeLog() As String
        Get
            Return _ChangeLog
        End Get
        Set(ByVal value As String)
            _ChangeLog = value
        End Set

    End Property

    Public Property SetupFolder() As String
        Get
            Return _SetupFolder
        End Get
        Set(ByVal value As String)
            _SetupFolder = value
        End Set

    End Property

    Public Property SetupFile() As String
        Get
            Return _SetupFile
        End Get
        Set(ByVal value As String)
            _SetupFile = value
        End Set

    End Property
#End Region

#Region "Methoden"

    ''' <summary>
    ''' Überprüft ob eine File auf einem Server verfügbar ist 
    ''' </summary>
    Private Function IsURLAvailable(ByVal sURL As String) As Boolean
        Dim request As HttpWebRequest

        Try
            request = CType(HttpWebRequest.Create(sURL), HttpWebRequest)
            With request
                .Proxy = WebRequest.DefaultWebProxy
                .Credentials = CredentialCache.DefaultCredentials
            End With
            Dim mywebresponse As WebResponse = request.GetResponse()
            mywebresponse.Close()
            Return True
        Catch ex As Exception

            Return False

        End Try

    End Function

    ''' <summary>
    ''' Überprüft ob das Internet verfügbar ist.
    ''' </summary>
    Private Function InternetAvailable() As Boolean
        If My.Computer.Network.IsAvailable Then
            Try
                Return My.Computer.Network.Ping("www.w3.org", 500)
            Catch e As Exception
                Return False
            End Try
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Liest eine Datei aus dem Netz aus.
    ''' </summary>
    ''' <param name="url">Link zur Internetdatei</param>
    ''' <returns>Der Text aus der Datei.</returns>
    Private Function ReadInternetFile(ByVal url As String) As String
        Dim fr As WebRequest
        fr = HttpWebRequest.Create(url)

        fr.Method = "GET"
        Using resp As WebResponse = fr.GetResponse()
            Using sr As New StreamReader(resp.GetResponseStream(), System.Text.Encoding.Default)
                Return sr.ReadToEnd
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Ändert den Wert in der Downloadzählerdatei auf dem Server.
    ''' </summary>
    Private Function WriteInternetFile() As Boolean
        Try
            _WebClient = New WebClient()

            Dim appversion As String = CurrentVersion.ToString

            Dim inhalt As String


            inhalt = ReadInternetFile(DownloadCounterFile)

            Dim lines() As String = inhalt.Split("'")
            Dim ArrList As New ArrayList()

            For Each line As String In lines
                If Not line = "" Then
                    If InStr(1, UCase(line), "[VERSION]", CompareMethod.Text) Then
                        Dim zeilen() As String = line.Split("[")
                        For Each zeile As String In zeilen
                            If InStr(1, UCase(zeile), "VERSION]", CompareMethod.Text) Then
                                If String.Equals(Split(zeile.Substring(zeile.IndexOf("]") + 1), ";")(0).Trim(), appversion, StringComparison.OrdinalIgnoreCase) Then
                                    Dim attwert() As String = Split(zeile, ";")
                                    attwert(1) = CStr(CInt(attwert(1)) + 1)
                                    ArrList.Add("[" & attwert(0) & ";" & attwert(1))
                                Else
                                    ArrList.Add("[" & zeile)
                                End If
                            Else
                                ArrList.Add("'" & zeile)
                            End If
                        Next
                    Else
                        ArrList.Add("'" & line)
                    End If
                End If

            Next
            Dim tempFile As String = System.IO.Path.GetTempPath & System.IO.Path.GetRandomFileName & ".txt"

            Dim fs As New FileStream(tempFile, FileMode.OpenOrCreate, _
                    FileAccess.ReadWrite)
            Dim s As New StreamWriter(fs)
            For Each item As String In ArrList
                If Not item = "" Then
                    If InStr(1, UCase(item), "[VERSION]", CompareMethod.Text) Then
                        item = item.Trim
                        s.WriteLine(item)
                    Else
                        s.Write(item)
                    End If
                End If
            Next

            s.Close()
            FTPUpload(tempFile)
            Kill(tempFile)

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Ändert die Downloadzählerdatei auf dem Server. 
    ''' </summary>
    ''' <param name="FilePath">Lokaler Pfad zur Datei.</param>
    ''' <returns>False bei einem Fehler. Sonst True.</returns>
    Private Function FTPUpload(ByVal FilePath As String)
        Try
            Dim ftpWeb As FtpWebRequest = WebRequest.Create(FTPFile)

            ftpWeb.Credentials = New NetworkCredential(FTPUsername, FTPUserpassword)
            ftpWeb.Method = "STOR"

            Dim byteArry() As Byte = System.IO.File.ReadAllBytes(FilePath)

            Dim sm As System.IO.Stream = ftpWeb.GetRequestStream()
            sm.Write(byteArry, 0, byteArry.Length)
            sm.Close()
            sm.Dispose()

        Catch ex As Exception
            Return False

        End Try
        Return True

    End Function

    Private Function GetDir() As String 'Verzeichnis. Für mich unbrauchbar.


        Dim myString, strDir As String
        Dim myStringArray() As String
        myString = _BuildURL
        myStringArray = Strings.Split(myString, "/", , CompareMethod.Binary)
        strDir = ""
        For i As Integer = 0 To myStringArray.Length - 2
            strDir = Path.Combine(strDir, myStringArray(i))
        Next i
        GetDir = strDir
    End Function

#Region "Public-Subs"


    ''' <summary>
    ''' Prüft ob eine neuere Version vorhanden ist.
    ''' </summary>
    ''' <returns>Searchresult</returns>
    Public Function SearchUpdate() As SearchResult
        If _Delay > 0 Then Thread.Sleep(_Delay)

        If IsURLAvailable(My.Settings.ConnectionCheckURL) Then
            Try
                ReadVersionFile(_VersionFileURL)
                If _CurrentVersion > _InstalledVersion Then
                    Return SearchResult.Yes
                Else
                    Return SearchResult.No
                End If
            Catch ex As Exception
                Return SearchResult.Err
            End Try
        Else
            Return SearchResult.Err
        End If

    End Function

    ''' <summary>
    ''' Lädt die aktuelle Installationsdatei herunter und speichert es an der Stelle wo vorgegeben.
    ''' </summary>
    ''' <param name="ziel">Ziel, wo das Update heruntergeladen werden soll.</param>
    ''' <remarks>Hat die URL eine falsche form (z.B. Windows-Dateipfade) wird ein Popup angezeigt.</remarks>
    Public Function DownloadBuildAsync(ByVal ziel As String) As Boolean
        Try
            If UseDownloadCounterFile Then WriteInternetFile()
            _WebClient = New Net.WebClient
            Dim uri As New Uri(BuildURL)

            _WebClient.DownloadFileAsync(uri, ziel)
            Return True

        Catch ex As UriFormatException
            MsgBox(ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Bricht den Downloadvorgang ab.
    ''' </summary>
    Public Sub CancelDownload()
        If _WebClient IsNot Nothing Then _WebClient.CancelAsync()
    End Sub

    'Sobald der Downloadfortschritt verändert wurde wird dieses Ereignis ausgelöst.
    Private Sub WebClient_DownloadProgressChanged(ByVal sender As Object, ByVal e As DownloadProgressChangedEventArgs) Handles _WebClient.DownloadProgressChanged
        RaiseEvent DownloadProgressChanged(Me, e)
    End Sub

    'Wenn der Download abgeschlossen ist wird dieses Ereignis ausgelöst.
    Private Sub WebClient_DownloadFileCompleted(ByVal sender As Object, ByVal e As AsyncCompletedEventArgs) Handles _WebClient.DownloadFileCompleted
        If e.Error Is Nothing Then
            RaiseEvent DownloadFileCompleted(Me, True)
        Else
            RaiseEvent DownloadFileCompleted(Me, False)
        End If
    End Sub

#End Region

#Region "Lesen und Schreiben in die Versionsdatei"


    Private Function GetSetupInfo(ByVal url As String) As Boolean

        Try
            Using rssReader As New XmlTextReader(url)
                rssReader.XmlResolver = Nothing
                Dim doc As XDocument = XDocument.Load(rssReader)
                Dim root As XElement = doc.Root.Element("Setup")

                If Not IsNothing(root) Then
                    For Each child As XElement In root.Elements
                        Select Case child.Name
                            Case "Version"
                                Me._CurrentVersion = New Version(child.Value)
                            Case "Download"
                                Me.SetupFile = child.Element("File").Value
                                Me.SetupFolder = child.Element("Folder").Value
                        End Select
                    Next

                    Me._BuildURL = CombineUrl(Me.SetupFolder, Me.SetupFile)
                End If


            End Using

            Return True

        Catch ex As Exception
            MsgBox("Error parsing XML - Section [Setup]." & vbNewLine & ex.Message, MsgBoxStyle.Exclamation)
            Throw New Exception("Error parsing XML - Section [Setup]." & vbNewLine & ex.Message)
        End Try

    End Function

    Private Function GetChangeLogInfo(ByVal url As String) As Boolean


        Try
            Using rssReader As New XmlTextReader(url)
                rssReader.XmlResolver = Nothing
                Dim doc As XDocument = XDocument.Load(rssReader)
                Dim root As XElement = doc.Root.Element("Changelog")

                Me.ChangeLog = String.Empty
                If Not IsNothing(root) Then
                    For Each child As XElement In root.Elements
                        Dim liste As List(Of String) = GetContentFromSubNode(child)

                        If liste.Count <> 0 Then
                            If Not String.IsNullOrWhiteSpace(Me.ChangeLog) Then
                                Me.ChangeLog &= vbCrLf & "   " & child.Name.LocalName & vbCrLf
                            Else
                                Me.ChangeLog &= "   " & child.Name.LocalName & vbCrLf
                            End If

                            For Each entry In liste
                                Me.ChangeLog &= vbTab & entry & vbCrLf
                            Next
                        End If
                    Next
                End If

            End Using

            Return True

        Catch ex As Exception
            MsgBox("Error parsing XML - Section [Changelog]." & vbNewLine & ex.Message, MsgBoxStyle.Exclamation)
            Throw New Exception("Error parsing XML - Section [Changelog]." & vbNewLine & ex.Message)
        End Try
    End Function

    Private Function GetContentFromSubNode(ByVal SubNode As XElement) As List(Of String)

        Try
            Dim lis As New List(Of String)

            For Each child As XElement In SubNode.Elements
                lis.Add(child.Value)
            Next

            Return lis
        Catch ex As Exception
            Return New List(Of String) 'Liste muss in diesem Fall leer sein
        End Try

    End Function

    Private Function ReadVersionFile(ByVal Url As String) As Boolean
        If Not GetSetupInfo(Url) Then Return False
        Return GetChangeLogInfo(Url)
    End Function

    Private Function CombineUrl(ByVal Part1 As String, ByVal Part2 As String) As String

        If Not Part1.EndsWith("/") Then
            Return String.Concat(Part1, "/", Part2)
        Else
            Return String.Concat(Part1, Part2)
        End If
    End Function


#End Region
#End Region

End Class
