Imports System.IO
Imports Xunit

Public Class LoggingTests
    <Fact>
    Public Sub WritesOnlyMessagesUpToTheLevel()
        Dim lFile = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() & ".log")
        ' Using disposes the logger before the file is read, so the written text is in the file by
        ' then.
        Using lLogger As New Finanzmanager.Logging.Logger(Finanzmanager.Logging.Logger.ELogLevel.iNormal, "5", lFile)
            lLogger.WriteLog("written", Finanzmanager.Logging.Logger.ELogLevel.iNormal)
            ' iDebug is not within the iNormal threshold, so this message must not reach the file.
            lLogger.WriteLog("dropped", Finanzmanager.Logging.Logger.ELogLevel.iDebug)
        End Using
        Dim lText = File.ReadAllText(lFile)
        Assert.Contains("written", lText)
        Assert.DoesNotContain("dropped", lText)
    End Sub
End Class
