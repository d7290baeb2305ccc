Namespace Finanzmanager.PrivateTypes.[Class]
    ''' <summary>
    ''' Where the update search looks (version file) and counts downloads. The addresses are the
    ''' program's (Classes.Functions.Common); the FTP upload of the counter has no address or
    ''' account in the program and stays empty until one is set.
    ''' </summary>
    Public Class UpdateInfos
        Public Property VersionUrl As String = Global.Finanzmanager.Classes.Functions.Common.UpdateVersionFile
        Public Property DownloadCounter As String = Global.Finanzmanager.Classes.Functions.Common.UpdateCounterFile
        Public Property DownloadCounterFTP As String = String.Empty
        Public Property FTPUsername As String = String.Empty
        Public Property FTPPassword As String = String.Empty
    End Class
End Namespace
