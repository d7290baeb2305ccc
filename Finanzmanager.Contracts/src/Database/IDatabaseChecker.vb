' Contract for checking a database, given its connection string, with a Boolean result.
Namespace Finanzmanager.Contracts.Database
    Public Interface IDatabaseChecker
        Function CheckDatabase(ConnectionString As String) As Boolean
    End Interface
End Namespace
