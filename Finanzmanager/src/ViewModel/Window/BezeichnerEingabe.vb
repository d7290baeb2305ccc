' Backs a dialog in which the user enters one text value and then confirms or cancels it. Setting
' Eingabe passes the text to CheckEingabe, which rejects it if it matches the regular expression
' in BlockChars and stores the outcome in CanExecuteOk. The confirm command is enabled only while
' that flag is set and the stored text is not blank. Either command records a WindowResults value
' and sets CloseView. BlockChars must be assigned before Eingabe for the filter to take effect.
Option Explicit On
Option Strict Off
Option Infer On

Imports System.Text.RegularExpressions
Imports Finanzmanager.PrivateTypes
Imports Finanzmanager.ViewModel
Imports Finanzmanager.ViewModel.Base


Namespace Finanzmanager.ViewModel.Window
    Public Class BezeichnerEingabe
        Inherits Base.ViewModelBase

        ''' <summary>
        ''' This stays Close unless one of the two commands fires, so closing the window any other
        ''' way reports Close.
        ''' </summary>
        Private _GetDialogResult As Finanzmanager.PrivateTypes.Enum.WindowResults = Finanzmanager.PrivateTypes.Enum.WindowResults.Close
        Private _Eingabe As String = String.Empty
        ''' <summary>
        ''' This holds the result of the last check, even for a rejected value, so confirming stays
        ''' disabled after a blocked entry while Eingabe still keeps the earlier accepted text.
        ''' </summary>
        Private Property CanExecuteOk As Boolean
        Private _Meldung As String = String.Empty
        Private _BlockChars As String = String.Empty


        Public Sub New(Container As Microsoft.Practices.Unity.IUnityContainer, Name As String)
            MyBase.New(Container, Name)
            CreateCommands()
        End Sub

        Public Property Meldung As String
            Get
                Return _Meldung
            End Get
            Set(value As String)
                _Meldung = value
            End Set
        End Property

        Public Property Eingabe As String
            Get
                Return _Eingabe
            End Get
            Set(value As String)
                ' A rejected value is dropped without any notice, and the previous text remains.
                If CheckEingabe(value) Then
                    _Eingabe = value
                End If
            End Set
        End Property

        Public ReadOnly Property GetDialogResult As Finanzmanager.PrivateTypes.Enum.WindowResults
            Get
                Return _GetDialogResult
            End Get
        End Property

        Public Property BlockChars As String
            Get
                Return _BlockChars
            End Get
            Set(value As String)
                _BlockChars = value
            End Set
        End Property

        Private Sub CreateCommands()
            _Commands.Clear()
            _Commands.Add("CmdCancel", New Finanzmanager.PrivateTypes.Class.Command("CmdCancel", lng.GetValue("Global", "CmdCancel", "Abbrechen"), New Finanzmanager.Special.RelayCommand(AddressOf CommandFired, Nothing)))
            ' Each command's tag equals its dictionary key, and CommandFired switches on that tag.
            _Commands.Add("CmdÜbernehmen", New Finanzmanager.PrivateTypes.Class.Command("CmdÜbernehmen", lng.GetValue("Global", "CmdÜbernehmen", "Übernehmen"),
                                                             New Finanzmanager.Special.RelayCommand(AddressOf CommandFired, Function() CanExecuteOk AndAlso Not String.IsNullOrWhiteSpace(Eingabe))))
        End Sub

        Private Sub CommandFired(CommandTag As Object)
            ' A null tag, or any tag other than the two keys, leaves the result and the window
            ' unchanged.
            If IsNothing(CommandTag) Then
                Return
            End If

            Select Case CStr(CommandTag)
                Case "CmdCancel"
                    _GetDialogResult = Finanzmanager.PrivateTypes.Enum.WindowResults.Cancel
                    CloseView = True
                Case "CmdÜbernehmen"
                    _GetDialogResult = Finanzmanager.PrivateTypes.Enum.WindowResults.Ok
                    CloseView = True
            End Select
        End Sub

        ''' <summary>
        ''' Prüft ob die Eingabe einen regexline ausdruck erfüllt
        ''' </summary>
        Private Function CheckEingabe(TextToCheck As String) As Boolean

            If Not String.IsNullOrWhiteSpace(BlockChars) Then
                ' BlockChars is used as a pattern, not as a list of characters: "[/\\]" rejects
                ' "a/b" case-insensitively. A null text or an invalid pattern makes IsMatch throw.
                If Regex.IsMatch(TextToCheck, BlockChars, RegexOptions.IgnoreCase) Then
                    CanExecuteOk = False
                    Return False
                Else
                    CanExecuteOk = True
                    Return True
                End If
            Else
                CanExecuteOk = True
                Return True
            End If
        End Function
    End Class
End Namespace
