Imports Microsoft.Win32
Imports System.IO

Namespace Finanzmanager.ViewModel.Window
Public Class MsgBoxSelectDatabase
   Inherits ViewModel.Base.ViewModelBase

#Region "Declaration"
   ''' <summary>
   ''' Defaults to Close, so a view closed by other means reports the same result as the quit
   ''' button.
   ''' </summary>
   Private _GetDialogResult As Enums.WindowResults = Enums.WindowResults.Close
   ''' <summary>
   ''' Stays empty unless a file was picked in NewDB or OpenDB; it only carries meaning together
   ''' with a New or Open result.
   ''' </summary>
   Private _GetDatabasePath As String = String.Empty
#End Region

#Region "Constructor"
   ''' <summary>
   ''' Initialisierung
   ''' </summary>
   ''' <param name="Name">Übergabe des Namens für das ViewModel</param>
   Public Sub New(ByVal Name As String)
      MyBase.New(Name)
      CreateCommands()
   End Sub
#End Region

#Region "Public Properties"
   ''' <summary>
   ''' Gibt den Hinweistext aus
   ''' </summary>
   ''' <returns></returns>
   Public ReadOnly Property DisplayMessage() As String
      Get
         Return lng.GetValue("MsgBoxAnlegen", "LblContent", "Es wurde keine Datenbank gefunden." & vbNewLine &
                             "Um eine neue Datenbank anzulegen, benutzen Sie bitte die Schaltfläche ''Neue Datenbank anlegen''." & vbNewLine &
                             "Wenn Sie eine bestehende Datenbank öffnen möchten, nutzen Sie bitte die Schaltfläche ''Datenbank öffnen''." & vbNewLine &
                             "Die Schaltfläche ''Beenden''schließt das Programm.")
      End Get
   End Property

   ''' <summary>
   ''' Dialogrückgabe vom Benutzer
   ''' </summary>
   ''' <value>
   ''' Neu, Öffnen, Abbruch, Fehler
   ''' </value>
   ''' <remarks></remarks>
   Public ReadOnly Property GetDialogResult() As Enums.WindowResults
      Get
         Return _GetDialogResult
      End Get
   End Property

   ''' <summary>
   ''' Pfad zur neuen bzw. zur versuchten geöffneten Datenbank
   ''' </summary>
   Public ReadOnly Property GetDatabasePath() As String
      Get
         Return _GetDatabasePath
      End Get
   End Property
#End Region

#Region "Private Properties"
   ''' <summary>
   ''' gibt das Standardverzeichnis zurück
   ''' </summary>
   Private ReadOnly Property DefaultDirectory() As String
      Get
         ' Non-mobile runs start in the user's Personal (Documents) folder; the mobile version
         ' uses a "db" folder under the startup path.
         Dim sDir As String = If(Not Application.IsMobileVersion, Environment.GetFolderPath(Environment.SpecialFolder.Personal), Path.Combine(Application.ApplicationStartupPath, "db"))
         ' Falls back to the startup path when the folder lookup returns an empty or blank string.
         If String.IsNullOrWhiteSpace(sDir) Then Return Application.ApplicationStartupPath
         Return sDir
      End Get
   End Property
#End Region

#Region "Commands and Command functions"
   ''' <summary>
   ''' Verarbeitet die Commands
   ''' </summary>
   ''' <param name="CommandTag"></param>
   Protected Sub CommandFired(ByVal CommandTag As Object)
      Dim strCommand As String = CType(CommandTag, String)

      Select Case strCommand
         Case "BtnNewDB" : NewDB()
         Case "BtnOpenDB" : OpenDB()
         ' Setting CloseView here is repeated by the check below, which closes the view for any
         ' non-null tag.
         Case "BtnClose" : CloseView = True : _GetDialogResult = Enums.WindowResults.Close
      End Select

      ' Every command closes the dialog, even when NewDB or OpenDB ended in Error, Abort or Close,
      ' so the caller must act on GetDialogResult.
      If Not IsNothing(CommandTag) Then
         CloseView = True
      End If
   End Sub

   ''' <summary>
   ''' Erzeugt die Commands
   ''' </summary>
   Private Sub CreateCommands()
      _Commands.Add("BtnNewDB", New CustomTypes.Command("BtnNewDB", lng.GetValue("MsgBoxAnlegen", "BtnNewDB", "Neue Datenbank anlegen"), New CustomTypes.RelayCommand(AddressOf CommandFired)))
      _Commands.Add("BtnOpenDB", New CustomTypes.Command("BtnOpenDB", lng.GetValue("MsgBoxAnlegen", "BtnOpenDB", "Datenbank öffnen"), New CustomTypes.RelayCommand(AddressOf CommandFired)))
      _Commands.Add("BtnClose", New CustomTypes.Command("BtnClose", lng.GetValue("Global", "BtnClose", "Beenden"), New CustomTypes.RelayCommand(AddressOf CommandFired)))
   End Sub

   ''' <summary>
   ''' Erzeugt eine neue Datenbank
   ''' </summary>
   ''' <remarks></remarks>
   Private Sub NewDB()
      Dim dlgSaveFile As New SaveFileDialog

      With dlgSaveFile
         .InitialDirectory = DefaultDirectory
         ' The filter has the form "caption (*.mdb)|*.mdb", so only .mdb files are listed.
         .Filter = lng.GetValue("Global", "Database", "Datenbank") & " (*.mdb)|*.mdb"
         .FilterIndex = 1
         ' Puts the process's current directory back after the dialog closes.
         .RestoreDirectory = True

         ' ShowDialog returns a nullable Boolean; comparing with True treats both False and
         ' Nothing as a dismissal.
         If .ShowDialog = True Then
            ' An existing file at the chosen path is deleted first. If deletion fails, the error
            ' goes to the global handler, the result becomes Error, and no path is stored.
            If File.Exists(.FileName) Then
               Try
                  File.Delete(.FileName)
               Catch ex As Exception
                  Application.GlobalExceptionHandler(Classes.Functions.Common.CreateNewException(lng.GetValue("MsgBoxAnlegen", "CreateNewError", "Beim Ersetzen der Datenbank ist ein Fehler aufgetreten."), ex))
                  _GetDialogResult = Enums.WindowResults.Error
                  Exit Sub
               End Try
            End If

            ' Only the path and result are recorded; this method does not create the database file
            ' itself.
            _GetDatabasePath = .FileName
            _GetDialogResult = Enums.WindowResults.New
         Else
            ' Dismissing the save dialog asks whether a default database should be created: Yes
            ' gives Abort, No gives Close.
            If MsgBox(lng.GetValue("MsgBoxAnlegen", "CreateCancel", "Es wurde keine Datenbank angelegt." & vbNewLine &
                                                "Soll eine Standarddatenbank  angelegt werden?" & vbNewLine & "Mit ''Ja'' wird " &
                                                "eine Datenbank generiert und ''Nein'' beendet das Programm..") _
                      , MsgBoxStyle.Question + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
               _GetDialogResult = Enums.WindowResults.Abort
            Else
               _GetDialogResult = Enums.WindowResults.Close
            End If
         End If
      End With
   End Sub

   ''' <summary>
   ''' Öffnet eine Datenbank
   ''' </summary>
   ''' <remarks></remarks>
   Private Sub OpenDB()
      Dim ofdOpenFile As New OpenFileDialog

      With ofdOpenFile
         .InitialDirectory = DefaultDirectory
         .Filter = lng.GetValue("Global", "Database", "Datenbank") & " (*.mdb)|*.mdb"
         .FileName = ""
         .FilterIndex = 1
         .RestoreDirectory = True

         ' Unlike NewDB, the chosen file is not checked here; its path is passed on with result
         ' Open.
         If .ShowDialog = True Then
            _GetDatabasePath = .FileName
            _GetDialogResult = Enums.WindowResults.Open
         Else
            ' Same prompt and mapping as in NewDB: Yes gives Abort and No gives Close.
            If MsgBox(lng.GetValue("MsgBoxAnlegen", "CreateCancel", "Es wurde keine Datenbank angelegt." & vbNewLine &
                                                "Soll eine Standarddatenbank  angelegt werden?" & vbNewLine & "Mit ''Ja'' wird " &
                                                "eine Datenbank generiert und ''Nein'' beendet das Programm..") _
                      , MsgBoxStyle.Question + MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
               _GetDialogResult = Enums.WindowResults.Abort
            Else
               _GetDialogResult = Enums.WindowResults.Close
            End If
         End If
      End With
   End Sub
#End Region

End Class
End Namespace
