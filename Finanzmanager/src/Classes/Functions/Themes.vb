Namespace Finanzmanager.Classes.Functions
    ''' <summary>
    ''' Applies the theme named in the settings (Settings/Theme@Key) to the views.
    ''' </summary>
    Public Class Themes
        Public Shared Sub LoadDictionaries(ThemeKey As String)
            If String.IsNullOrWhiteSpace(ThemeKey) Then Exit Sub
            DevExpress.Xpf.Core.ApplicationThemeHelper.ApplicationThemeName = ThemeKey
        End Sub
    End Class
End Namespace
