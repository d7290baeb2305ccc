' Wraps database-level work for the application: creating a password-protected database file,
' unlocking an existing file at startup, listing its tables, and changing its password or
' compacting it. Every collaborator is resolved from the injected Unity container on each use, so
' the container must set IUContainer before any member is called. Creation and login share state
' through Repository.Datenbank, where they store the plain password and its AES-encrypted form for
' later database access. The login path also writes the encrypted key, or clears the stored
' database path, in the XML settings file named by My.Settings.XMLPath.
Imports Finanzmanager.Data.Repositories
Imports Contracts.Repository
Imports Finanzmanager.PrivateTypes.Class
Imports Finanzmanager.PrivateTypes.Enumeration
Imports Microsoft.Practices.Unity

Namespace Finanzmanager.Datenbank.General
    ''' <summary>
    ''' This class manage all tasks for the database
    ''' </summary>
    Public Class Datenbank

        ''' <summary>
        ''' The IUnityContainer
        ''' </summary>
        <Dependency>
        Public Property IUContainer As IUnityContainer

        ''' <summary>
        ''' The Repository
        ''' </summary>
        Private ReadOnly Property Repository As Repository
            Get
                ' Resolved from the container on every access rather than held in a field, so each
                ' use gets whatever instance the container's registration provides.
                Return IUContainer.Resolve(Of Repository)()
            End Get
        End Property

        ''' <summary>
        ''' The Languagerepository
        ''' </summary>
        Private ReadOnly Property lng As ILngRepository
            Get
                ' Supplies the dialog and message texts below; each GetValue call passes a section
                ' name, a key and German text.
                Return IUContainer.Resolve(Of ILngRepository)()
            End Get
        End Property

        ''' <summary>
        ''' Creates a new Access database
        ''' </summary>
        Public Function Datenbank_erstellen() As Boolean

            Dim Passwort As String = ""

            Dim PasswortReply As String = ""

            ' ParameterOverrides sets the constructor parameter "Name" to the localized window
            ' title for this one resolve only.
            Dim PasswortFenster As ViewModel.Window.PasswortEingabe = IUContainer.Resolve(Of ViewModel.Window.PasswortEingabe)(New ParameterOverrides From {{"Name", lng.GetValue("Datenbank", "DbErstellenPWTitle", "Datenbankpasswort")}})
            With PasswortFenster
                .Meldung = lng.GetValue("Datenbank", "DbErstellenPWMeldung", "Möchten Sie die Datenbank jetzt mit einem Passwort schützen?" & vbNewLine & "Wenn Sie kein Passwort einrichten wollen, lassen Sie bitte das Eingabefeld leer.")
                .LblPWContent = lng.GetValue("Global", "LblPWContent", "Passwort:")
                .LblPWReplyContent = lng.GetValue("Global", "LblPWReplyContent", "Passwort wiederholen:")
                ' Special characters are refused. Length is capped by the repository's
                ' MaxPWLenght. BlockChars is a regular-expression character class of rejected
                ' characters, and the error text lists the same characters for the user.
                .SonderzeichenVerbieten = True
                .MaxLenght = Repository.Datenbank.MaxPWLenght
                .BlockChars = "[';§\$\^°µ~\|#€]"
                .ErrorMSGPasswortChars = lng.GetValue("Global", "DatabasePWChars", "Nicht erlaubte Zeichen sind: ;§\$\^°µ~\|#€'")
                .ErrorMSGPasswortNotMatch = lng.GetValue("Global", "PWNotMatch", "Passwörter stimmen nicht überein.")
            End With
            ' ShowDialog is modal, so the code below reads PasswortFenster.Passwort only after the
            ' window closes. The value may be empty, which the prompt text presents as choosing no
            ' password.
            Dim FensterController As New Special.WindowController
            FensterController.ShowDialog(PasswortFenster, Nothing)

            Try
                Dim dbManager As Global.Contracts.Database.IDatabase = IUContainer.Resolve(Of Global.Contracts.Database.IDatabase)()
                ' The entered password, empty or not, goes straight to CreateDatabase. Repository
                ' state is updated only when creation reports True.
                If dbManager.CreateDatabase(Repository.Datenbank.Pfad, PasswortFenster.Passwort) = True Then

                    'Passwort erfolgreich gesetzt
                    Repository.Datenbank.Passwort = PasswortFenster.Passwort

                    ' The password is encrypted with MasterPW so it can be kept in the settings.
                    ' CheckPassword later decrypts it with the same MasterPW, so both sides must
                    ' use the same key.
                    Dim AESManager As Global.Contracts.AES.IAES = IUContainer.Resolve(Of Global.Contracts.AES.IAES)()
                    Repository.Datenbank.AESPasswortString = AESManager.ConvertStringToAES(PasswortFenster.Passwort, Repository.Datenbank.MasterPW)

                    ' And evaluates both operands. The method fails here only when both the plain
                    ' password and its encrypted form are blank.
                    If String.IsNullOrWhiteSpace(Repository.Datenbank.Passwort) And String.IsNullOrWhiteSpace(Repository.Datenbank.AESPasswortString) Then
                        Return False
                    End If

                    Return True
                Else
                    Return False
                End If
            Catch ex As Exception
                ' Failures in resolving, creating or encrypting are passed to the global handler
                ' and become False instead of propagating.
                Application.GlobalExceptionHandler(ex)
                Return False
            End Try

            Return True
        End Function

        ''' <summary>
        ''' check if the database have a password
        ''' </summary>
        ''' <returns>true if login is successfully</returns>
        Public Function CheckPassword() As Boolean
            ' The database, AES and XML services are resolved once here and shared by all branches
            ' below.
            Dim DBManager As Global.Contracts.Database.IDatabase = IUContainer.Resolve(Of Global.Contracts.Database.IDatabase)()
            Dim AESManager As Global.Contracts.AES.IAES = IUContainer.Resolve(Of Global.Contracts.AES.IAES)()
            Dim Xml As Global.Contracts.Xml.IXml = IUContainer.Resolve(Of Global.Contracts.Xml.IXml)()

            ' Asks the file at Pfad whether it is password protected. A protected file goes
            ' through the stored-key and prompt logic, and an unprotected one goes to the branch
            ' at the end.
            If DBManager.hasDatabasePassword(Repository.Datenbank.Pfad) = True Then
                'Datenbank ist passwortgeschützt
                If String.IsNullOrWhiteSpace(Repository.Datenbank.AESPasswortString) = False Or String.IsNullOrWhiteSpace(Repository.Datenbank.AESPasswortString) Then
                    'Application Passwort in den Einstellungen vorhanden
                    Dim PWiAppstring As String = AESManager.ConvertAESToString(Repository.Datenbank.AESPasswortString, Repository.Datenbank.MasterPW)

                    ' First attempt: the stored encrypted key is decrypted and tried against the
                    ' file. If it opens the file, the plain password is cached and the user is
                    ' never prompted.
                    If DBManager.CheckDBPasswort(PWiAppstring, Repository.Datenbank.Pfad) = True Then
                        Repository.Datenbank.Passwort = PWiAppstring
                        Return True
                    Else
                        Dim PassWort As String = String.Empty
                        Dim PasswortReply As String = String.Empty

                        ' The stored key failed or was stale, so the user is asked directly, using
                        ' the same window type as creation.
                        Dim PasswortFenster As ViewModel.Window.PasswortEingabe = IUContainer.Resolve(Of ViewModel.Window.PasswortEingabe)(New ParameterOverrides From {{"Name", lng.GetValue("Datenbank", "DbErstellenPWTitle", "Datenbankpasswort")}})
                        With PasswortFenster
                            .Meldung = lng.GetValue("Global", "TypeDatabasePW", "Bitte geben Sie das Kennwort für die Datenbank ein." & vbNewLine & "Falls kein Passwort eingerichtet wurde, so lassen Sie bitte das Eingabefeld leer.")
                            .LblPWContent = lng.GetValue("Global", "LblPWContent", "Passwort:")
                            ' Only one box is shown, because entering an existing password needs
                            ' no repeat confirmation.
                            .PasswortBox2Visible = System.Windows.Visibility.Hidden
                            .SonderzeichenVerbieten = True
                            .MaxLenght = Repository.Datenbank.MaxPWLenght
                            .BlockChars = "[';§\$\^°µ~\|#€]"
                            .ErrorMSGPasswortChars = lng.GetValue("Global", "DatabasePWChars", "Nicht erlaubte Zeichen sind: ;§\$\^°µ~\|#€'")
                        End With
                        ' The window controller here comes from the container, not from New as in
                        ' Datenbank_erstellen.
                        Dim FensterController As Special.WindowController = IUContainer.Resolve(Of Special.WindowController)()
                        FensterController.ShowDialog(PasswortFenster, Nothing)

                        ' The typed password is verified against the file before anything is
                        ' saved. On success, the plain and encrypted forms are refreshed in the
                        ' repository.
                        If DBManager.CheckDBPasswort(PasswortFenster.Passwort, Repository.Datenbank.Pfad) = True Then
                            Repository.Datenbank.Passwort = PasswortFenster.Passwort

                            Repository.Datenbank.AESPasswortString = AESManager.ConvertStringToAES(PasswortFenster.Passwort, Repository.Datenbank.MasterPW)
                            ' Persists the new encrypted key under the Datenbank settings node, so
                            ' the next start passes the check at 405 without a prompt.
                            Xml.XML_Wert_Speichern(My.Settings.XMLPath, "Finanzmanager/Einstellungen/Datenbank", "Key", Repository.Datenbank.AESPasswortString)
                            Return True
                        Else
                            ' A wrong password ends the attempt. The stored database path is
                            ' blanked, so the next start does not reopen the same file. Closing
                            ' the program is left to the caller that receives False.
                            MsgBox(lng.GetValue("Global", "TypeDatabasePWError", "Das Passwort war nicht korrekt. Das Programm wird beendet."), MsgBoxStyle.Critical)
                            Xml.XML_Wert_Speichern(My.Settings.XMLPath, "Finanzmanager/Einstellungen/Datenbank", "Path", "")
                            Return False
                        End If
                    End If
                Else
                    MsgBox("Critical Error in Class Datenbank!" & vbNewLine & "Code: 10", MsgBoxStyle.Critical, "Fatal Error")
                    Repository.Settings.ApplicationExitCode = 10
                    Return False
                End If
            Else
                'kein Passwort gesetzt
                Repository.Datenbank.Passwort = ""
                ' An unprotected file gets an empty cached password and an empty saved Key. This
                ' keeps a key left over from an earlier protected file from being tried again.
                Xml.XML_Wert_Speichern(My.Settings.XMLPath, "Finanzmanager/Einstellungen/Datenbank", "Key", "")
                Return True
            End If

        End Function

        ''' <summary>
        ''' Returns all tables, which was used as years
        ''' </summary>
        ''' <param name="ConnectionString">the connectionstring</param>
        ''' <returns>the year tables</returns>
        Public Function GetYearTables(ConnectionString As String) As List(Of Global.Contracts.Database.ITable.Table)
            ' The database service does the actual table discovery. This wrapper only adds error
            ' reporting.
            Try
                Dim dbManager As Global.Contracts.Database.IDatabase = IUContainer.Resolve(Of Global.Contracts.Database.IDatabase)()
                Return dbManager.GetYearTables(ConnectionString)
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation)
                Application.GlobalExceptionHandler(ex)
                ' Returns Nothing on failure rather than an empty list, so callers must check for
                ' Nothing before iterating.
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Gets all special Tables (e.g. Templates, Settings...)
        ''' </summary>
        ''' <param name="ConnectionString">the connectionstring</param>
        ''' <returns>the special tables</returns>
        Public Function GetSpecialTables(ConnectionString As String) As List(Of Global.Contracts.Database.ITable.Table)
            Try
                Dim dbManager As Global.Contracts.Database.IDatabase = IUContainer.Resolve(Of Global.Contracts.Database.IDatabase)()
                ' Works like GetYearTables, including the Nothing result on failure. Which tables
                ' count as special is decided by the database service.
                Return dbManager.GetSpecialTables(ConnectionString)
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation)
                Application.GlobalExceptionHandler(ex)
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Gets all Tables from the database
        ''' </summary>
        ''' <param name="ConnectionString">the connectionstring</param>
        ''' <param name="SkipSystemTables">true to skip the system tables</param>
        ''' <returns>the tables</returns>
        Public Function GetAllTables(ConnectionString As String, Optional SkipSystemTables As Boolean = True) As List(Of Global.Contracts.Database.ITable.Table)
            Try
                Dim dbManager As Global.Contracts.Database.IDatabase = IUContainer.Resolve(Of Global.Contracts.Database.IDatabase)()
                ' SkipSystemTables is forwarded unchanged and is True when the caller omits it.
                Return dbManager.GetAllTables(ConnectionString, SkipSystemTables)
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation)
                Application.GlobalExceptionHandler(ex)
                Return Nothing
            End Try
        End Function


        ''' <summary>
        ''' check if the database have a password
        ''' </summary>
        ''' <param name="Path">the database path</param>
        ''' <returns>true if the database have a password</returns>
        Public Function HasDatabasePassword(Path As String) As Boolean
            Try
                Dim DBManager As Global.Contracts.Database.IDatabase = IUContainer.Resolve(Of Global.Contracts.Database.IDatabase)()
                Return DBManager.hasDatabasePassword(Path)
            Catch ex As Exception
                ' Unlike the table-listing methods, this and the remaining methods show no message
                ' box and do not call the global handler. Exceptions reach the caller.
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Change the Database Password
        ''' </summary>
        ''' <param name="Path">the database path</param>
        ''' <param name="NewPassword">the new Password</param>
        ''' <param name="OldPassword">the old Password</param>
        ''' <returns>true if the password was changed</returns>
        Public Function ChangeDBPassword(Path As String, NewPassword As String, OldPassword As String) As Boolean
            Try
                Dim DBManager As Global.Contracts.Database.IDatabase = IUContainer.Resolve(Of Global.Contracts.Database.IDatabase)()
                ' The interface takes the old password first, then the new one, then the path.
                ' This is the reverse of this method's own parameter order, so keep the mapping
                ' when editing.
                Return DBManager.ChangeDBPasswort(OldPassword, NewPassword, Path)
            Catch ex As Exception
                Throw ex
            End Try
        End Function

        ''' <summary>
        ''' Compress a database
        ''' </summary>
        ''' <param name="InputPath">the path for the compress database</param>
        ''' <param name="OutputPath">the path for the new compressde database</param>
        ''' <param name="Password">the database password</param>
        ''' <returns>True the databese was compress </returns>
        Public Function CompressDatabase(InputPath As String, OutputPath As String, Password As String) As Boolean
            Try
                Dim DBManager As Global.Contracts.Database.IDatabase = IUContainer.Resolve(Of Global.Contracts.Database.IDatabase)()
                ' The fourth argument is always passed as False. The compacted copy is written to
                ' OutputPath, and the result is whatever the database service reports.
                Return DBManager.CompactDatabase(InputPath, OutputPath, Password, False)
            Catch ex As Exception
                Throw ex
            End Try
        End Function

    End Class


End Namespace
