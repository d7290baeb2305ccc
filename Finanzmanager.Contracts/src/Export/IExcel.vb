' Contract for exporting nested dictionaries of values to a named file, with a Boolean result and
' events that report creation success or failure.
Namespace Finanzmanager.Contracts.Export
    Public Interface IExcel

        Event CreationSuccessful()

        Event CreationFailed()

        Event MonthCreationSuccessful()

        ReadOnly Property CanCreateXLSX As Boolean

        Function ExportDataTable2Excel(ByVal Dateiname As String, ByVal Values As Dictionary(Of String, Dictionary(Of String, Object)), Optional ByVal CSVForEachYear As Boolean = True) As Boolean

    End Interface
End Namespace
