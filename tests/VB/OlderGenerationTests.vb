Imports System.IO
Imports Microsoft.Practices.Unity
Imports Xunit

' The older VB generation of Finanzmanager (start Application.2) loads its texts through the older contracts (Contracts):
' ReadLanguageFile fills the ILngRepository (Data.Repositories.Language) from the language file.
Public Class OlderGenerationTests
    ''' <summary>
    ''' Each test gets its own language file under a random name.
    ''' </summary>
    Private Shared Function LanguageFile() As String
        Dim lPath = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName() & ".xml")
        ' Each text sits under a Region and a key element, with one child element per culture
        ' holding the translation.
        File.WriteAllText(lPath, "<language><Region Name=""Global""><CmdClose><de-DE>Beenden</de-DE><en-US>Close</en-US></CmdClose></Region></language>")
        Return lPath
    End Function

    Private Shared Function NewContainer() As UnityContainer
        ' A single Language instance is registered, so the reader fills the same repository the
        ' test later resolves.
        Dim lContainer As New UnityContainer()
        lContainer.RegisterInstance(Of Global.Contracts.Repository.ILngRepository)(New Finanzmanager.Data.Repositories.Language())
        lContainer.RegisterType(Of Global.Contracts.LanguageReader.ILanguageReader, Finanzmanager.Data.Reader.LanguageReader)()
        Return lContainer
    End Function

    <Fact>
    Public Sub LoadsTheTextsOfTheChosenLanguage()
        Dim lContainer = NewContainer()

        ' "English" must select the en-US texts, so CmdClose becomes "Close".
        Assert.True(New Finanzmanager.Data.Reader.ReadLanguageFile(lContainer).LoadLanguage(LanguageFile(), "English"))

        Dim lng = lContainer.Resolve(Of Global.Contracts.Repository.ILngRepository)()
        Assert.Equal("Close", lng.GetValue("Global", "CmdClose", "Beenden"))
        ' CmdCancel is not in the file, so the third argument comes back as the fallback.
        Assert.Equal("Abbrechen", lng.GetValue("Global", "CmdCancel", "Abbrechen"))
    End Sub

    <Fact>
    Public Sub KeepsTheTextsWhenTheLanguageFileIsMissing()
        Dim lContainer = NewContainer()
        Dim lReader As New Finanzmanager.Data.Reader.ReadLanguageFile(lContainer)
        ' This first load fills the repository with the German texts.
        lReader.LoadLanguage(LanguageFile(), "Deutsch")

        ' A path that was never created makes LoadLanguage return False.
        Assert.False(lReader.LoadLanguage(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName()), "English"))

        ' With an empty fallback, "Beenden" can only come from the repository, which shows the
        ' failed load left the earlier texts in place.
        Assert.Equal("Beenden", lContainer.Resolve(Of Global.Contracts.Repository.ILngRepository)().GetValue("Global", "CmdClose", ""))
    End Sub
End Class
