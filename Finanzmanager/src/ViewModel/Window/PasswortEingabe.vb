' View model for a password entry dialog with an optional confirmation field. The Passwort and
' PasswortReply setters accept a value only when CheckPassword lets it pass; a rejected value
' keeps the previous text and disables the apply command. Cancel closes the view with Abort, and
' apply closes it with Apply when both entries match or the second box is hidden. Callers read
' GetDialogResult afterwards, and it stays Close if the window is closed any other way. The caller
' sets the labels, messages, forbidden-character pattern and box visibility through plain
' properties.
Imports System.Text.RegularExpressions
Imports Finanzmanager.Helper
Imports Finanzmanager.PrivateTypes.Enum
Imports Finanzmanager.PrivateTypes.Class
Imports Finanzmanager.ViewModel.Base
Imports Microsoft.Practices.Unity
Imports System.Windows

Namespace Finanzmanager.ViewModel.Window
Public Class PasswortEingabe
    Inherits Base.ViewModelBase


#Region "Constructors"

    Public Sub New(ByVal Container As IUnityContainer, ByVal Name As String)
        MyBase.New(Container, Name)
        CreateCommands()

    End Sub
#End Region

#Region "Properties"

    ''' <summary>
    ''' Defaults to Close, so a window shut without either command reports Close.
    ''' </summary>
    Private _GetDialogResult As WindowResults = WindowResults.Close
    Private _PasswortReply As String = String.Empty
    Private _Passwort As String = String.Empty

    ''' <summary>
    ''' Read by the apply command's can-execute predicate and updated only by CheckPassword.
    ''' </summary>
    Private Property CanExecuteÜbernehmen As Boolean = True


    Public Property Meldung As String = String.Empty

    Public Property Passwort As String
        Get
            Return _Passwort
        End Get
        Set(value As String)
            If CheckPassword(value) Then
                _Passwort = value
            End If
        End Set
    End Property

    Public Property PasswortReply As String
        Get
            Return _PasswortReply
        End Get
        Set(value As String)
            If CheckPassword(value) Then
                _PasswortReply = value
            End If
        End Set
    End Property

    Public ReadOnly Property GetDialogResult As WindowResults
        Get
            Return _GetDialogResult
        End Get
    End Property


    Public Property SonderzeichenVerbieten As Boolean = False

    Public Property BlockChars As String = String.Empty

    Public Property MaxLenght As Integer = -1

    Public Property LblPWContent As String = String.Empty

    Public Property LblPWReplyContent As String = String.Empty

    Public Property PasswortBox1Visible As Visibility = Visibility.Visible

    Public Property PasswortBox2Visible As Visibility = Visibility.Visible

    Public Property ErrorMSGPasswortChars As String = String.Empty

    Public Property ErrorMSGPasswortNotMatch As String = String.Empty


#End Region

#Region "Methods"

    Private Sub CreateCommands()
        Dim ComamndFired As Action(Of Object) = Sub(CommandTag) CommandFired(CommandTag)
        ' The predicate ignores its argument and reflects the last CheckPassword outcome.
        Dim CheckCanExecute As Predicate(Of Object) = Function() CanExecuteÜbernehmen


        _Commands.Add("CmdCancel", New Command("CmdCancel", lng.GetValue("Global", "CmdCancel", "Abbruch"), New Special.RelayCommand(ComamndFired)))
        _Commands.Add("CmdÜbernehmen", New Command("CmdÜbernehmen", lng.GetValue("Global", "CmdÜbernehmen", "Übernehmen"), New Special.RelayCommand(ComamndFired, CheckCanExecute)))
    End Sub


    Protected Sub CommandFired(ByVal CommandTag As Object)
        Select Case CommandTag
            Case "CmdCancel"
                _GetDialogResult = WindowResults.Abort
                ' Clearing goes through the setter, so it is checked by CheckPassword like typed
                ' input.
                Passwort = ""
                CloseView = True
            ' Any tag other than CmdCancel is handled as apply.
            Case Else
                ' A hidden or collapsed confirmation box makes the match check irrelevant, so a
                ' single entry is accepted.
                If Passwort = PasswortReply _
                    Or PasswortBox2Visible = Visibility.Hidden _
                    Or PasswortBox2Visible = Visibility.Collapsed _
                    Then
                    _GetDialogResult = WindowResults.Apply
                    CloseView = True
                Else
                    MsgBox(ErrorMSGPasswortNotMatch, MsgBoxStyle.Exclamation)
                End If
        End Select
    End Sub

    Private Function CheckPassword(ByVal TextToCheck As String) As Boolean

        ' The check applies only when a pattern is set and special characters are forbidden;
        ' otherwise every value passes and CanExecuteÜbernehmen stays as it was.
        If String.IsNullOrWhiteSpace(BlockChars) Then Return True
        If SonderzeichenVerbieten = False Then Return True


        ' BlockChars is a regular expression matched case-insensitively anywhere in the text; for
        ' example, the pattern [#$] rejects "ab#c" and re-enables apply for "abc".
        If Regex.IsMatch(TextToCheck, BlockChars, RegexOptions.IgnoreCase) Then
            MsgBox(ErrorMSGPasswortChars, MsgBoxStyle.Exclamation)
            Me.CanExecuteÜbernehmen = False
            Return False
        Else
            Me.CanExecuteÜbernehmen = True
            Return True
        End If
    End Function

#End Region


End Class
End Namespace
