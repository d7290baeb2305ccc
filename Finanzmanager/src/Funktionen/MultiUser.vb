Imports Contracts.Database, Contracts.Repository, Finanzmanager.PrivateTypes.Class
Imports Microsoft.Practices.Unity
Imports System.Windows
Imports Finanzmanager.Special
Imports Finanzmanager.PrivateTypes.Enum

Namespace Finanzmanager.Funktionen
    ''' <summary>
    ''' Wraps the read, insert, update and delete operations on the DBUser table, plus the password
    ''' prompt that makes a user active. Each public method catches its own errors, shows a message
    ''' box and passes a wrapped exception to Application.GlobalExceptionHandler. It then returns an
    ''' empty list, Nothing or False instead of throwing.
    ''' </summary>
    Public Class MultiUser
        Implements IDisposable

		''' <summary>
		''' Container given to the constructor. The table access object, the repository, the
		''' language texts and the dialog windows are all resolved through it when needed.
		''' </summary>
		Private Property IUContainer As Microsoft.Practices.Unity.IUnityContainer
        Public Sub New(IUContainer As Microsoft.Practices.Unity.IUnityContainer)
            Me.IUContainer = IUContainer
        End Sub
        ''' <summary>
        ''' Resolved again on every access rather than stored, so each call uses what the container
        ''' currently returns. The database connection used by every query comes from here.
        ''' </summary>
        Private ReadOnly Property Repository As Data.Repositories.Repository
            Get
                Return IUContainer.Resolve(Of Data.Repositories.Repository)()
            End Get
        End Property
		''' <summary>
		''' Language lookup. Every GetValue call passes a section, a key and a German fallback text.
		''' </summary>
		Private ReadOnly Property lng As ILngRepository
			Get
				Return IUContainer.Resolve(Of ILngRepository)()
			End Get
		End Property


        Public Function GetAllUser() As List(Of PrivateTypes.Class.User)
            Try
                Dim Table As ITable = IUContainer.Resolve(Of ITable)()
                Dim Daten As New DataSet
                Dim AllUser As New List(Of PrivateTypes.Class.User)

                ' Reads the whole DBUser table. Only the first table of the returned DataSet is
                ' used.
                Daten = Table.ReadTable(Repository.Datenbank.Connection, New ITable.Table With {.Name = "DBUser"})

                For Each Row As DataRow In Daten.Tables(0).Rows
                    ' A Standard value stored as True converts to -1, which equals True in Visual
                    ' Basic, so isDefault becomes 1. A stored False gives 0.
                    AllUser.Add(New PrivateTypes.Class.User With {.ID = Row("ID"), .isDefault = If(CInt(Row("Standard")) = True, 1, 0), .Name = Row("Name").ToString, .Passwort = Row("Passwort").ToString, .HideMyData = Convert.ToBoolean(Row("HideMyData"))})
                Next

                Return AllUser
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation)
                Call Application.GlobalExceptionHandler(CreateNewException(lng.GetValue("MultiUser", "GetAllUserError", "Beim Ermitteln der Datenbankbenutzer ist ein Fehler aufgetreten."), ex))
                ' On failure callers get an empty list, not Nothing, so they can loop over the
                ' result without a null check.
                Return New List(Of PrivateTypes.Class.User)
            End Try
        End Function

		Public Function CreateNewUser(ByVal User As User) As Boolean
			Try
				Dim Table As ITable = IUContainer.Resolve(Of ITable)()
				' The row is built without an ID column; see ConvertUserToDataTable.
				Dim ConvertedUser As DataTable = ConvertUserToDataTable(User)

				' The result is whatever InsertLine reports for the DBUser table.
				Return Table.InsertLine(Repository.Datenbank.Connection, New ITable.Table With {.Name = "DBUser"}, ConvertedUser)
			Catch ex As Exception
				MsgBox(ex.Message, MsgBoxStyle.Exclamation)
				' The user's name replaces #Placeholder# before the message is wrapped around the
				' original exception.
				Dim NewMsg As String = ReplaceString(lng.GetValue("MultiUser", "CreateNewUser", "Beim anlegen des neuen Benutzers ''#Placeholder#'' ist ein Fehler aufgetreten."), "#Placeholder#", "''" & User.Name & "''")
				ex = CreateNewException(NewMsg, ex)

				Call Application.GlobalExceptionHandler(ex)
				Return False
			End Try
		End Function

		''' <summary>
		''' Looks up one user by Name when one is given, otherwise by ID when it is non-zero,
		''' otherwise by the row flagged Standard. Returns Nothing on any failure, including when no
		''' row matches.
		''' </summary>
		Public Function GetUserInformation(Optional ByVal Name As String = "", Optional ByVal ID As Integer = 0) As PrivateTypes.Class.User
            Dim User As New User
            Try
                Dim Table As ITable = IUContainer.Resolve(Of ITable)()
                Dim SqlCommand As String = "Select * From DBUser Where "
                Dim Daten As New DataSet
                Dim Tabelle As DataTable

                If Not String.IsNullOrEmpty(Name) Then
                    ' Single quotes are doubled so that a name containing an apostrophe stays
                    ' inside the SQL string literal.
                    SqlCommand = SqlCommand & "Name='" & Name.Replace("'", "''") & "'"
                ElseIf ID <> 0 Then
                    SqlCommand = SqlCommand & "ID=" & ID.ToString
                Else
                    SqlCommand = SqlCommand & "Standard=True"
                End If

                Daten = Table.ReadTable(Repository.Datenbank.Connection, SqlCommand)
                Tabelle = Daten.Tables(0)
                ' This fallback applies only to the default-user lookup: with no Standard row, the
                ' first row of the whole table is taken. A Name or ID with no match still reaches
                ' the exception below.
                If Tabelle.Rows.Count = 0 AndAlso String.IsNullOrEmpty(Name) AndAlso ID = 0 Then
                    SqlCommand = "Select * From DBUser"
                    Daten = Table.ReadTable(Repository.Datenbank.Connection, SqlCommand)
                    Tabelle = Daten.Tables(0)
                End If
                ' Thrown on purpose, so the catch block shows the message and the method returns
                ' Nothing.
                If Tabelle.Rows.Count = 0 Then Throw New Exception(lng.GetValue("MultiUser", "GetUserInformationNothingFound", "Es konnte kein Benutzer gefunden werden! [Row.Count=0]"))

                ' Only the first returned row is read. If several rows share a Name, whichever one
                ' the database returns first wins.
                With User
                    .Name = Tabelle.Rows(0).Item("Name").ToString
                    ' The stored value is turned into text, parsed with Convert.ToBoolean and then
                    ' converted to Integer for isDefault.
                    .isDefault = CType(Convert.ToBoolean(Tabelle.Rows(0).Item("Standard").ToString), Integer)
                    .Passwort = Tabelle.Rows(0).Item("Passwort").ToString
                    .ID = Tabelle.Rows(0).Item("ID").ToString
                    .HideMyData = CType(Convert.ToBoolean(Tabelle.Rows(0).Item("HideMyData").ToString), Integer)
                End With

                Return User
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation)
                Call Application.GlobalExceptionHandler(CreateNewException(lng.GetValue("MultiUser", "GetUserInformation", "Fehler beim Ermitteln der Benutzerinformationen."), ex))
                Return Nothing
            End Try
        End Function

        ''' <summary>
        ''' Shows the password dialog for User. Only when the entry equals the stored password does
        ''' User become the active user in ProgrammInfos. A non-empty ShowByErrorMessage replaces
        ''' the default wrong-password text.
        ''' </summary>
        Public Function LoadUser(ByVal User As User, Optional ByVal ShowByErrorMessage As String = "") As Boolean
            Try
                ' The parameter override passes the dialog title as the constructor argument named
                ' Name.
                Dim Window As ViewModel.Window.PasswortEingabe = IUContainer.Resolve(Of ViewModel.Window.PasswortEingabe)(New Microsoft.Practices.Unity.ParameterOverrides From {{"Name", lng.GetValue("MultiUser", "LoadUserPwUserTitle", "Benutzerpasswort eingeben")}})
                With Window
                    .Meldung = ReplaceString(lng.GetValue("MultiUser", "LoadUserPwUserMessage", "Geben Sie das Passwort für den Benutzer ''#Placeholder#'' ein." & vbNewLine & "Achten Sie auf die Groß- und Kleinschreibung."), "#Placeholder#", User.Name)
                    .LblPWContent = lng.GetValue("Global", "LblPWContent", "Passwort:")
                    ' Rejects the characters matched by the BlockChars pattern, the same set named
                    ' in the error text.
                    .SonderzeichenVerbieten = True
                    .BlockChars = "['§°\^´`]"
                    .ErrorMSGPasswortChars = lng.GetValue("Global", "UserPWChars", "Nicht erlaubte Zeichen sind: '§°^´`")
                    ' Hides the second password box, since an existing password is only checked
                    ' here, not entered twice.
                    .PasswortBox2Visible = Visibility.Collapsed
                End With

                ' ShowDialog blocks until the window closes, so the dialog result and Passwort are
                ' final when read below.
                Call IUContainer.Resolve(Of WindowController).ShowDialog(Window, Nothing)
                ' Cancelling or closing the dialog returns False with no message and leaves the
                ' active user unchanged.
                If Window.GetDialogResult = WindowResults.Abort Or Window.GetDialogResult = WindowResults.Close Then Return False
                ' The entered text is compared with the stored value as it is.
                If Window.Passwort = User.Passwort Then
                    Repository.ProgrammInfos.AktiverUser = User
                    Return True
                Else
                    If String.IsNullOrEmpty(ShowByErrorMessage) Then
                        MsgBox(lng.GetValue("MultiUser", "LoadUserPwFalse", "Das eingegebene Passwort war nicht korrekt. Das Programm wird nun ohne Benutzerdaten geladen." & vbNewLine & "Sie können dann über den Menüpunkt ''Benutzer wechseln'' einen Benutzer auswählen."))
                    Else
                        MsgBox(ShowByErrorMessage)
                    End If

                    Return False
                End If
            Catch ex As Exception
                Dim NewMsg As String = ReplaceString(lng.GetValue("MultiUser", "LoadUserError", "Leider ist beim Laden des Benutzers ''#Placeholder#'' ein Fehler aufgetreten."), "#Placeholder#", "''" & User.Name & "''")
                ex = CreateNewException(NewMsg, ex)
                MsgBox(ex.Message, MsgBoxStyle.Exclamation)
                Call Application.GlobalExceptionHandler(ex)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Writes HideMyData, Standard, Name and Passwort to the row whose ID equals User.ID; the
        ''' ID itself is not changed. Returns the result of UpdateLine.
        ''' </summary>
        Public Function Update(ByVal User As User) As Boolean
            Try
                Dim UpdateValuesList As New List(Of ITable.UpdateValues)
                Dim UpdateValues As New ITable.UpdateValues With {.Where = "ID=" & User.ID.ToString}
                UpdateValues.Content.Add(New ITable.UpdateValues.Values With {.Column = "HideMyData", .NewValue = User.HideMyData})
                UpdateValues.Content.Add(New ITable.UpdateValues.Values With {.Column = "Standard", .NewValue = User.isDefault})
                UpdateValues.Content.Add(New ITable.UpdateValues.Values With {.Column = "Name", .NewValue = User.Name})
                UpdateValues.Content.Add(New ITable.UpdateValues.Values With {.Column = "Passwort", .NewValue = User.Passwort})
                UpdateValuesList.Add(UpdateValues)
                Return IUContainer.Resolve(Of ITable).UpdateLine(Repository.Datenbank.Connection, New ITable.Table With {.Name = "DBUser"}, UpdateValuesList)
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation)
                Call Application.GlobalExceptionHandler(CreateNewException("Function [Update] Class[MultiUser]", ex))
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Deletes the DBUser row whose ID equals User.ID and returns the result of DeleteLine.
        ''' </summary>
        Public Function DeleteUser(ByVal User As User) As Boolean
            Try
                Dim Table As ITable = IUContainer.Resolve(Of ITable)()
                Return Table.DeleteLine(Repository.Datenbank.Connection, New ITable.Table With {.Name = "DBUser"}, "ID=" & User.ID)
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation)
                Call Application.GlobalExceptionHandler(CreateNewException("Function [DeleteUser] Class[MultiUser]", ex))
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Builds a one-row DataTable with Name, Passwort, Standard and HideMyData, in the shape
        ''' InsertLine receives; ID is left out. Errors are rethrown wrapped, so the catch in
        ''' CreateNewUser reports them.
        ''' </summary>
        Private Function ConvertUserToDataTable(ByVal UserInformation As User) As DataTable
            Try
                Dim Tabelle As New DataTable
                With Tabelle.Columns
                    .Add("Name", GetType(String))
                    .Add("Passwort", GetType(String))
                    .Add("Standard", GetType(Boolean))
                    .Add("HideMyData", GetType(Boolean))
                End With

                With UserInformation
                    Dim row2 As DataRow = Tabelle.NewRow()
                    row2("Name") = .Name
                    row2("Passwort") = .Passwort
                    row2("Standard") = .isDefault
                    row2("HideMyData") = .HideMyData
                    Tabelle.Rows.Add(row2)
                End With

                Return Tabelle
            Catch ex As Exception
                Throw New Exception("Function [ConvertUserToDataTable] Class [MultiUser]", ex)
            End Try
        End Function

        Private disposedValue As Boolean
        ''' <summary>
        ''' Sets disposedValue on each call. No resources are released here, and the container
        ''' reference is kept.
        ''' </summary>
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
            End If
            Me.disposedValue = True
        End Sub
        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

    End Class
End Namespace
