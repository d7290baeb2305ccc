' Reads a whole year table of entries and filters it in memory by user, set of users, month or set
' of months. Every overload except the first GetYearContent accepts an already loaded JahresWerte
' list and queries the database through GetFullContentYear only when that list is Nothing. This
' lets a caller load a year once and filter it many times. Filtering uses List.FindAll, which
' builds new lists, so a passed-in JahresWerte list keeps its contents, though the Record objects
' in the result are shared with it. Exceptions are rethrown to the caller.
Imports Contracts.Database

Namespace Finanzmanager.Datenbank.Content
Public Class MonatLesen

    ''' <summary>
    ''' Used only by GetFullContentYear. Every overload reaches the database solely through that
    ''' method.
    ''' </summary>
    Private Property TableManager As ITable

    Public Sub New(ByVal TableManagement As ITable)
        TableManager = TableManagement
    End Sub


#Region "Functions"

    ''' <summary>
    ''' Returns every record of the year for all users, in the order GetFullContentYear gives
    ''' (ascending Datum).
    ''' </summary>
    Public Overloads Function GetYearContent(ByVal ConnectionString As String, ByVal Jahr As String) As List(Of PrivateTypes.Class.Record)
        Try
            Dim RecordList As List(Of PrivateTypes.Class.Record) = GetFullContentYear(ConnectionString, Jahr)
            Return RecordList
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' ConnectionString and Jahr matter only when JahresWerte is Nothing. With a list given, no
    ''' query runs and only its records with UserID equal to User.ID are kept.
    ''' </summary>
    Public Overloads Function GetYearContent(ByVal ConnectionString As String, ByVal Jahr As String, ByVal User As PrivateTypes.Class.User, Optional ByVal JahresWerte As List(Of PrivateTypes.Class.Record) = Nothing) As List(Of PrivateTypes.Class.Record)
        Try
            Dim RecordList As List(Of PrivateTypes.Class.Record) = If(IsNothing(JahresWerte), GetFullContentYear(ConnectionString, Jahr), JahresWerte)
            RecordList = RecordList.FindAll(Function(item As PrivateTypes.Class.Record)
                                                If item.UserID = User.ID Then Return True Else Return False
                                            End Function)

            Return RecordList
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Collects the IDs first, then keeps records whose UserID is in that list. For example, users
    ''' with IDs 3 and 5 keep records of user 3 or 5. An empty user list gives an empty result, and
    ''' duplicate users change nothing.
    ''' </summary>
    Public Overloads Function GetYearContent(ByVal ConnectionString As String, ByVal Jahr As String, ByVal User As List(Of PrivateTypes.Class.User), Optional ByVal JahresWerte As List(Of PrivateTypes.Class.Record) = Nothing) As List(Of PrivateTypes.Class.Record)
        Try
            Dim RecordList As List(Of PrivateTypes.Class.Record) = If(IsNothing(JahresWerte), GetFullContentYear(ConnectionString, Jahr), JahresWerte)

            Dim UserIdList As New List(Of Integer)
            For Each person In User
                UserIdList.Add(person.ID)
            Next

            RecordList = RecordList.FindAll(Function(item As PrivateTypes.Class.Record)
                                                If UserIdList.Contains(item.UserID) Then Return True Else Return False
                                            End Function)
            Return RecordList
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Keeps records of the given month for all users.
    ''' </summary>
    Public Overloads Function GetMonthContent(ByVal ConnectionString As String, ByVal Jahr As String, ByVal Monat As Byte, Optional ByVal JahresWerte As List(Of PrivateTypes.Class.Record) = Nothing) As List(Of PrivateTypes.Class.Record)
        Try
            Dim RecordList As List(Of PrivateTypes.Class.Record) = If(IsNothing(JahresWerte), GetFullContentYear(ConnectionString, Jahr), JahresWerte)
            RecordList = RecordList.FindAll(Function(item As PrivateTypes.Class.Record)
                                                If item.Monat = Monat Then Return True Else Return False
                                            End Function)

            Return RecordList
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Applies the month filter, then the user filter. A record must pass both, so the order does
    ''' not change the result.
    ''' </summary>
    Public Overloads Function GetMonthContent(ByVal ConnectionString As String, ByVal Jahr As String, ByVal Monat As Byte, ByVal User As PrivateTypes.Class.User, Optional ByVal JahresWerte As List(Of PrivateTypes.Class.Record) = Nothing) As List(Of PrivateTypes.Class.Record)
        Try
            Dim RecordList As List(Of PrivateTypes.Class.Record) = If(IsNothing(JahresWerte), GetFullContentYear(ConnectionString, Jahr), JahresWerte)
            RecordList = RecordList.FindAll(Function(item As PrivateTypes.Class.Record)
                                                If item.Monat = Monat Then Return True Else Return False
                                            End Function)
            RecordList = RecordList.FindAll(Function(item As PrivateTypes.Class.Record)
                                                If item.UserID = User.ID Then Return True Else Return False
                                            End Function)

            Return RecordList
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Same as the single-user overload, except a record is kept if its UserID belongs to any user
    ''' in the list.
    ''' </summary>
    Public Overloads Function GetMonthContent(ByVal ConnectionString As String, ByVal Jahr As String, ByVal Monat As Byte, ByVal User As List(Of PrivateTypes.Class.User), Optional ByVal JahresWerte As List(Of PrivateTypes.Class.Record) = Nothing) As List(Of PrivateTypes.Class.Record)
        Try
            Dim RecordList As List(Of PrivateTypes.Class.Record) = If(IsNothing(JahresWerte), GetFullContentYear(ConnectionString, Jahr), JahresWerte)
            Dim UserIdList As New List(Of Integer)
            For Each person In User
                UserIdList.Add(person.ID)
            Next
            RecordList = RecordList.FindAll(Function(item As PrivateTypes.Class.Record)
                                                If item.Monat = Monat Then Return True Else Return False
                                            End Function)
            RecordList = RecordList.FindAll(Function(item As PrivateTypes.Class.Record)
                                                If UserIdList.Contains(item.UserID) Then Return True Else Return False
                                            End Function)

            Return RecordList
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' A record is kept if its month is any entry of Monat and its UserID is in the user list. For
    ''' example, Monat {1, 2, 3} selects a quarter. An empty Monat or user list yields an empty
    ''' result.
    ''' </summary>
    Public Overloads Function GetMonthContent(ByVal ConnectionString As String, ByVal Jahr As String, ByVal Monat As List(Of Byte), ByVal User As List(Of PrivateTypes.Class.User), Optional ByVal JahresWerte As List(Of PrivateTypes.Class.Record) = Nothing) As List(Of PrivateTypes.Class.Record)
        Try
            Dim RecordList As List(Of PrivateTypes.Class.Record) = If(IsNothing(JahresWerte), GetFullContentYear(ConnectionString, Jahr), JahresWerte)
            Dim UserIdList As New List(Of Integer)
            For Each person In User
                UserIdList.Add(person.ID)
            Next
            RecordList = RecordList.FindAll(Function(item As PrivateTypes.Class.Record)
                                                If Monat.Contains(item.Monat) Then Return True Else Return False
                                            End Function)
            RecordList = RecordList.FindAll(Function(item As PrivateTypes.Class.Record)
                                                If UserIdList.Contains(item.UserID) Then Return True Else Return False
                                            End Function)

            Return RecordList
        Catch ex As Exception
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Jahr is used directly as the table name, so each year is its own table. Rows come back
    ''' sorted by Datum ascending and are converted by DataTableToRecord. Errors are wrapped with
    ''' this method's name before rethrowing.
    ''' </summary>
    Private Function GetFullContentYear(ByVal ConnectionString As String, ByVal Jahr As String) As List(Of PrivateTypes.Class.Record)
        Try
            Dim ds As DataSet = TableManager.ReadTable(ConnectionString, "Select * From " + Jahr + " Order By Datum Asc")
            Dim RecordList As List(Of PrivateTypes.Class.Record) = Funktionen.Converter.DataTableToRecord(ds.Tables(0))

            Return RecordList
        Catch ex As Exception
            ex = Funktionen.Allgemeines.CreateNewException("Function [GetFullContentYear]", ex)
            Throw ex
        End Try
    End Function

#End Region


End Class
End Namespace
