' Code-behind for a backstage page whose constructor reads two text files embedded in the assembly
' and shows each one in its own text box, then plays the fly-in storyboard once loaded.
Imports System.Reflection
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.IO
Namespace Finanzmanager.View.Usercontrols.Backstage
    ''' <summary>
    ''' Interaktionslogik für Licenses.xaml
    ''' </summary>
    Partial Public Class Licenses : Inherits System.Windows.Controls.UserControl

        Public Sub New()
            ' Dieser Aufruf ist erforderlich.
            InitializeComponent()
            Dim reader As StreamReader
            Dim SR As Stream
            Dim SB As New StringBuilder
            ' GetManifestResourceStream returns Nothing for an unknown name and the StreamReader
            ' constructor then throws, so this name must match the embedded resource exactly.
            SR = Assembly.GetExecutingAssembly().GetManifestResourceStream("Finanzmanager.FM-License.txt")
            reader = New StreamReader(SR)
            ' Reading line by line with AppendLine turns every line ending into
            ' Environment.NewLine and adds one after the last line even if the file had none.
            While reader.Peek <> -1
                SB.AppendLine(reader.ReadLine)
            End While
            TxtFMLicense.Text = SB.ToString
            SB.Clear()
            reader.Dispose()
            SR.Dispose()
            ' A fresh builder is used and the same read, show and dispose steps run again for the
            ' second resource.
            SB = New StringBuilder
            SR = Assembly.GetExecutingAssembly().GetManifestResourceStream("Finanzmanager.Ms-PL.txt")
            reader = New StreamReader(SR)
            While reader.Peek <> -1
                SB.AppendLine(reader.ReadLine)
            End While
            TxtMsPL.Text = SB.ToString
            SB.Clear()
            reader.Dispose()
            SR.Dispose()
        End Sub

        Private Sub License_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded
            Dim Story As Animation.Storyboard = CType(TryFindResource("UserControlFlyIn"), Animation.Storyboard)
            If Not IsNothing(Story) Then Story.Begin(Me)
        End Sub
    End Class
End Namespace
