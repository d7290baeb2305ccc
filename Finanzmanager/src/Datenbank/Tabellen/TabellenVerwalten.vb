' Creates, checks and drops database tables by resolving a fresh ITable from the Unity container
' on each call and passing it a connection and a table description. Table definitions arrive as
' XML schema entries (copied into ITable.Table with their columns and default rows), as ready
' ITable.Table objects, or as a schema key looked up in the settings' XML schema stream.
' CheckTables walks every schema entry and creates each missing table, deleting it again if
' creation fails. Every public method catches its own exceptions, shows a localized message box,
' hands the exception to Application.GlobalExceptionHandler and returns False, so callers see any
' failure only as False.
Imports Microsoft.Practices.Unity
Imports Finanzmanager.Funktionen.Allgemeines

Namespace Finanzmanager.Datenbank.Tabellen

Public Class TabellenVerwalten

    ''' <summary>
    ''' Set by Unity property injection, so instances must be resolved or built up through the
    ''' container; every method resolves its ITable or IXmlTableReader from it.
    ''' </summary>
    <Dependency()>
    Public Property IUContainer As IUnityContainer

    ''' <summary>
    ''' Supplies the database connection used by every method except Drop, and the settings holding
    ''' the schema stream and the application exit code.
    ''' </summary>
    <Dependency()>
    Public Property Repository As Data.Repositories.Repository

    ''' <summary>
    ''' Provides the localized error texts; the third argument of each GetValue call is the German
    ''' default text.
    ''' </summary>
    <Dependency()>
    Public Property lng As Global.Contracts.Repository.ILngRepository

   
    ''' <summary>
    ''' Translates an XML schema entry into the ITable.Table model and creates it on the repository
    ''' connection.
    ''' </summary>
    Public Function CreateTable(TableInfo As Global.Contracts.Xml.IXmlTableReader.XmlTable) As Boolean
        Try

            Dim ITable = IUContainer.Resolve(Of Global.Contracts.Database.ITable)
            Dim Table As New Global.Contracts.Database.ITable.Table
            With Table
                ' The primary key settings are copied unchanged; the ITable implementation decides
                ' how to apply them.
                .CreatePrimaryKey = TableInfo.CreatePrimaryKey
                .Name = TableInfo.Name
                .PrimaryKey = TableInfo.PrimaryKey
                For Each Spalten In TableInfo.Spalten
                    .Spalten.Add(New Global.Contracts.Database.ITable.Table.Column With {
                                 .Name = Spalten.Name,
                                 .Typ = Spalten.Typ
                        })
                Next

                ' Each XML default row becomes one RowContent, and each of its cells becomes one
                ' Content entry with column name, value and type.
                For Each Item In TableInfo.DefaultContent
                    Dim NewDefaultContent As New Global.Contracts.Database.ITable.Table.RowContent
                    For Each Con In Item.RowContent
                        NewDefaultContent.Contents.Add(New Global.Contracts.Database.ITable.Table.RowContent.Content With {
                                                            .ColumnName = Con.ColumnName,
                                                            .Value = Con.Value,
                                                            .Typ = Con.Typ
                                                        })
                    Next

                    .DefaultContent.Add(NewDefaultContent)

                Next

            End With


            ' The ITable result is returned as is, so a False from the implementation passes
            ' through without a message box.
            Return ITable.CreateTable(Repository.Datenbank.Connection, Table)
        Catch ex As Exception
            ' ReplaceString uses the placeholder as a case-insensitive regex pattern, so
            ' "#placeholder#" would also be replaced.
            Dim ExceptionMsg As String = ReplaceString(lng.GetValue("TabellenVerwalten", "CreateTableError", "Beim Erstellen der Tabelle #Placeholder# ist ein Fehler aufgetreten."), "#Placeholder#", TableInfo.Name)
            ' CreateNewException appends the original message to the localized text; if the
            ' original already had an inner exception, that inner one becomes the new inner
            ' exception instead of the original.
            ex = CreateNewException(ExceptionMsg, ex)

            ' The dialog appears before the global handler runs, so the user sees the error even
            ' if the handler ends the application.
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)

            Application.GlobalExceptionHandler(ex)
            Return False
        End Try

    End Function

    Public Function CreateTable(TableInfo As Global.Contracts.Database.ITable.Table) As Boolean

        Try

            Dim ITable = IUContainer.Resolve(Of Global.Contracts.Database.ITable)
     
            Return ITable.CreateTable(Repository.Datenbank.Connection, TableInfo)
        Catch ex As Exception
            Dim ExceptionMsg As String = ReplaceString(lng.GetValue("TabellenVerwalten", "CreateTableError", "Beim Erstellen der Tabelle #Placeholder# ist ein Fehler aufgetreten."), "#Placeholder#", TableInfo.Name)
            ex = CreateNewException(ExceptionMsg, ex)

            MsgBox(ex.Message, MsgBoxStyle.Exclamation)

            Application.GlobalExceptionHandler(ex)
            Return False
        End Try

    End Function
 
    ''' <summary>
    ''' Looks up a schema by key and optionally creates it under a different table name, for example
    ''' a schema reused under the name "Archiv".
    ''' </summary>
    Public Function CreateTable(SchemaKey As String, Optional Tablename As String = Nothing) As Boolean

        Try

            Dim ITable = IUContainer.Resolve(Of Global.Contracts.Database.ITable)
            Dim IXmlTableReader = IUContainer.Resolve(Of Global.Contracts.Xml.IXmlTableReader)
            ' Reads the schema stream held in the repository settings; an unknown key or a missing
            ' name leads to the exception below.
            Dim TableInfo = IXmlTableReader.GetTableSchema(Repository.Settings.XmlTableSchemaStream, SchemaKey)


            If Not IsNothing(TableInfo) AndAlso Not String.IsNullOrEmpty(TableInfo.Name) Then
                ' A name made only of whitespace is ignored, so the schema's own name is kept.
                If Not IsNothing(Tablename) AndAlso Not String.IsNullOrWhiteSpace(Tablename) Then
                    TableInfo.Name = Tablename
                End If
                ' The XmlTable overload catches and reports its own errors and returns False, so a
                ' failed creation shows only one message box rather than a second one from this
                ' catch.
                Return CreateTable(TableInfo)
            Else
                Throw New Exception("Schemekey not found!")
            End If
        Catch ex As Exception
            Dim ExceptionMsg As String

            ExceptionMsg = lng.GetValue("TabellenVerwalten", "CreateTableError", "Beim Erstellen der Tabelle #Placeholder# ist ein Fehler aufgetreten.")
            ' Names the table in the message by the override name if one was given, otherwise by
            ' the schema key, because TableInfo may be Nothing here.
            ExceptionMsg = ReplaceString(ExceptionMsg, "#Placeholder#", If(Not IsNothing(Tablename) AndAlso Not String.IsNullOrWhiteSpace(Tablename), Tablename, SchemaKey))

            ex = CreateNewException(ExceptionMsg, ex)

            MsgBox(ex.Message, MsgBoxStyle.Exclamation)

            Application.GlobalExceptionHandler(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Only the name is copied from the schema entry, since existence is checked by name alone.
    ''' </summary>
    Public Function TableExists(TableInfo As Global.Contracts.Xml.IXmlTableReader.XmlTable) As Boolean

        Dim myMsgBoxText As String
        Dim Exists As Boolean
        Dim Table As Global.Contracts.Database.ITable.Table
        Dim ITable As Global.Contracts.Database.ITable
        Try
            ITable = IUContainer.Resolve(Of Global.Contracts.Database.ITable)
            Table = New Global.Contracts.Database.ITable.Table
            Table.Name = TableInfo.Name
            Exists = ITable.TableExists(Repository.Datenbank.Connection, Table)
            ' On error the method also returns False, so False means either that the table is
            ' absent or that the check failed.
            Return Exists
        Catch ex As Exception
            myMsgBoxText = lng.GetValue("TabellenVerwalten", "TableExistsError", "Beim Prüfen, ob die Tabelle #Placeholder# vorhanden ist, ist ein Fehler aufgetreten.")
            ' The name is wrapped in two single quotes on each side, so "Kategorien" appears as
            ' ''Kategorien'' in the message.
            myMsgBoxText = ReplaceString(myMsgBoxText, "#Placeholder#", "''" & TableInfo.Name & "''")
            ' Unlike CreateTable, the message holds only the localized text; the original message
            ' stays in the inner exception.
            ex = New Exception(myMsgBoxText, ex)
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            Application.GlobalExceptionHandler(ex)
            Return False
        End Try

    End Function

    Public Function TableExists(TableInfo As Global.Contracts.Database.ITable.Table) As Boolean

        Dim myMsgBoxText As String
        Dim Exists As Boolean
        Dim ITable As Global.Contracts.Database.ITable
        Try
            ITable = IUContainer.Resolve(Of Global.Contracts.Database.ITable)

            Exists = ITable.TableExists(Repository.Datenbank.Connection, TableInfo)
            Return Exists
        Catch ex As Exception
            myMsgBoxText = lng.GetValue("TabellenVerwalten", "TableExistsError", "Beim Prüfen, ob die Tabelle #Placeholder# vorhanden ist, ist ein Fehler aufgetreten.")
            myMsgBoxText = ReplaceString(myMsgBoxText, "#Placeholder#", "''" & TableInfo.Name & "''")
            ex = New Exception(myMsgBoxText, ex)
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            Application.GlobalExceptionHandler(ex)
            Return False
        End Try

    End Function

    Public Function TableExists(Tablename As String) As Boolean

        Dim myMsgBoxText As String
        Dim Exists As Boolean
        Dim Table As Global.Contracts.Database.ITable.Table
        Dim ITable As Global.Contracts.Database.ITable
        Try
            ITable = IUContainer.Resolve(Of Global.Contracts.Database.ITable)
            Table = New Global.Contracts.Database.ITable.Table
            Table.Name = Tablename
            Exists = ITable.TableExists(Repository.Datenbank.Connection, Table)
            Return Exists
        Catch ex As Exception
            myMsgBoxText = lng.GetValue("TabellenVerwalten", "TableExistsError", "Beim Prüfen, ob die Tabelle #Placeholder# vorhanden ist, ist ein Fehler aufgetreten.")
            myMsgBoxText = ReplaceString(myMsgBoxText, "#Placeholder#", "''" & Tablename & "''")
            ex = New Exception(myMsgBoxText, ex)
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            Application.GlobalExceptionHandler(ex)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Brings the database structure in line with all tables listed in the XML schema stream and
    ''' records an exit code on the two known failures.
    ''' </summary>
    Public Function CheckTables() As Boolean
        Dim myMsgBoxText As String
        Try
            Dim ITable = IUContainer.Resolve(Of Global.Contracts.Database.ITable)
            Dim IXmlTableReader = IUContainer.Resolve(Of Global.Contracts.Xml.IXmlTableReader)

            Dim TableList As New List(Of Global.Contracts.Xml.IXmlTableReader.XmlTable)

            If IsNothing(Repository.Settings.XmlTableSchemaStream) Then
                ' Exit code 112 is set before throwing; the catch below appends "Missing stream!
                ' [Code:112]" to the dialog text.
                Repository.Settings.ApplicationExitCode = 112
                Throw New Exception("Missing stream! [Code:112]")
            End If

            ' Replaces the empty list created above with the schema entries read from the stream.
            TableList = IXmlTableReader.GetAllTableSchema(Repository.Settings.XmlTableSchemaStream)

            For Each Table In TableList
                ' A failed check throws and ends in the catch block below, so only missing
                ' tables lead to a create attempt here.
                If Not ITable.TableExists(Repository.Datenbank.Connection, New Global.Contracts.Database.ITable.Table With {.Name = Table.Name}) Then

                    ' This calls the XmlTable overload, which has already shown its own message
                    ' box when it returns False.
                    If CreateTable(Table) Then
                        Continue For
                    Else

                        ' Removes whatever part of the table the failed attempt may have left, so
                        ' a later CheckTables run will try again.
                        ITable.DeleteTable(Repository.Datenbank.Connection, New Global.Contracts.Database.ITable.Table With {
                    .Name = Table.Name}
                                           )

                        ' Returns at the first failed table, so the tables after it in the schema
                        ' list are neither checked nor created.
                        Repository.Settings.ApplicationExitCode = 113 'Fehler beim Anlegen der Tabellen

                        Return False
                    End If

                End If

            Next

            Return True
        Catch ex As Exception
            myMsgBoxText = lng.GetValue("TabellenVerwalten", "CheckTablesError", "Beim prüfen der Datenbankstruktur ist ein Fehler aufgetreten.")
            myMsgBoxText = myMsgBoxText & vbNewLine & ex.Message

            ex = New Exception(myMsgBoxText, ex)

            MsgBox(ex.Message, MsgBoxStyle.Exclamation)

            Application.GlobalExceptionHandler(ex)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Uses the given connection string instead of the repository connection, so it can target
    ''' another database.
    ''' </summary>
    Public Function Drop(ConnectionString As String, Table As String) As Boolean
        Dim myMsgBoxText As String
        Dim TablenInfo As Global.Contracts.Database.ITable.Table
        Dim IdbTabel As Global.Contracts.Database.ITable

        Try
            ' An empty or missing name counts as success without contacting the database.
            If String.IsNullOrEmpty(Table) Then
                Return True
            End If

            IdbTabel = IUContainer.Resolve(Of Global.Contracts.Database.ITable)
            TablenInfo = New Global.Contracts.Database.ITable.Table With {.Name = Table}

            Return IdbTabel.DeleteTable(ConnectionString, TablenInfo)
        Catch ex As Exception
            ' This uses the "DeleteTable" text key, unlike the "…Error" keys used by the other
            ' methods.
            myMsgBoxText = ReplaceString(lng.GetValue("TabellenVerwalten", "DeleteTable", "Beim Löschen der Tabelle #Placeholder# ist ein Fehler aufgetreten."), "#Placeholder#", Table)

            ex = CreateNewException(myMsgBoxText, ex)

            MsgBox(ex.Message, MsgBoxStyle.Exclamation)

            Application.GlobalExceptionHandler(ex)

            Return False
        End Try
    End Function

End Class

End Namespace
