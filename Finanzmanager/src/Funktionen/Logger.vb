Imports Contracts.Log

Namespace Finanzmanager.Funktionen
    ''' <summary>
    ''' The error log of the older generation (Contracts's ILogger): the program's file logger (Finanzmanager.Logging)
    ''' writing to the given log file.
    ''' </summary>
    Public Class Logger
        Inherits Global.Finanzmanager.Logging.Logger
        Implements ILogger

        Public Sub New(LogFile As String)
            MyBase.New(ELogLevel.iDebug, "5", LogFile)
        End Sub

        Public ReadOnly Property LogFile As String Implements ILogger.LogFile
            Get
                Return LogFilePath
            End Get
        End Property

        Public Function WriteContent(ToWrite As String) As Boolean Implements ILogger.WriteContent
            Try
                WriteLog(ToWrite, ELogLevel.iError)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Function WriteContent(Ex As Exception) As Boolean Implements ILogger.WriteContent
            Try
                WriteLog(Ex.Message, Ex, Nothing)
                Return True
            Catch lEx As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Creates (or empties) the file FileName in the folder Path.
        ''' </summary>
        Public Function CreateNewLog(Path As String, FileName As String) As Boolean Implements ILogger.CreateNewLog
            Try
                IO.Directory.CreateDirectory(Path)
                IO.File.WriteAllText(IO.Path.Combine(Path, FileName), String.Empty)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function
    End Class
End Namespace
