' Backstage page model that offers a fixed list of donation amounts, each paired with a link,
' remembers the chosen link and opens it when the donate button fires. The constructor sets the
' selection to the link of the first amount before building the command, so the button has a
' target even if the user never picks an amount. CreateCommands registers a single command whose
' RelayCommand routes to CommandFired, and that method tells buttons apart by the string it
' receives as parameter.
Imports System.ComponentModel
Imports FM.Logging
Imports Finanzmanager.Classes.Functions
Imports Finanzmanager.Controller
Imports Finanzmanager.CustomTypes
Imports Finanzmanager.Views.Windows

Namespace Finanzmanager.ViewModel.Usercontrols.Backstage

    Public Class General
        Inherits WorkspaceBase
        
        ''' <summary>
        ''' Holds a link string, not the amount label shown to the user.
        ''' </summary>
        Private _SelectedDonation As String

#Region "Constructor"

        Public Sub New(Name As String)
            MyBase.New(Name)
            ' The default matches the link of the first DonateValues entry, so a list bound by
            ' value starts with the smallest amount selected.
            SelectedDonation = "https://www.paypal.com/cgi-bin/webscr?cmd=_s-xclick&hosted_button_id=YOUR_BUTTON_ID_079"
            CreateCommands()
        End Sub

#End Region

#Region "Properties"

        ''' <summary>
        ''' Taken from the application assembly's version, so it changes only with the build.
        ''' </summary>
        Public ReadOnly Property Version As String
            Get
                Return My.Application.Info.Version.ToString()
            End Get
        End Property

        ''' <summary>
        '''     Values for donation.
        ''' </summary>
        ''' <value>The donate values.</value>
        Public ReadOnly Property DonateValues As List(Of KeyValuePair(Of String, String))
            Get
                ' A new list is built on every read, so a caller changing it cannot alter the
                ' offered amounts. The order of the Add calls is the display order, smallest
                ' amount first. Keys are labels with a comma as decimal separator, and values are
                ' the links stored into SelectedDonation.
                Dim ReturnValue As New List(Of KeyValuePair(Of String, String))
                ReturnValue.Add(
                    New KeyValuePair(Of String, String)("0,79€",
                                                         "https://www.paypal.com/cgi-bin/webscr?cmd=_s-xclick&hosted_button_id=YOUR_BUTTON_ID_079"))
                ReturnValue.Add(
                    New KeyValuePair(Of String, String)("1€",
                                                         "https://www.paypal.com/cgi-bin/webscr?cmd=_s-xclick&hosted_button_id=YOUR_BUTTON_ID_1"))
                ReturnValue.Add(
                    New KeyValuePair(Of String, String)("2€",
                                                         "https://www.paypal.com/cgi-bin/webscr?cmd=_s-xclick&hosted_button_id=YOUR_BUTTON_ID_2"))
                ReturnValue.Add(
                    New KeyValuePair(Of String, String)("3€",
                                                         "https://www.paypal.com/cgi-bin/webscr?cmd=_s-xclick&hosted_button_id=YOUR_BUTTON_ID_3"))
                ReturnValue.Add(
                    New KeyValuePair(Of String, String)("4€",
                                                         "https://www.paypal.com/cgi-bin/webscr?cmd=_s-xclick&hosted_button_id=YOUR_BUTTON_ID_4"))
                ReturnValue.Add(
                    New KeyValuePair(Of String, String)("5€",
                                                         "https://www.paypal.com/cgi-bin/webscr?cmd=_s-xclick&hosted_button_id=YOUR_BUTTON_ID_5"))
                ReturnValue.Add(
                    New KeyValuePair(Of String, String)("10€",
                                                         "https://www.paypal.com/cgi-bin/webscr?cmd=_s-xclick&hosted_button_id=YOUR_BUTTON_ID_10"))
                ReturnValue.Add(
                    New KeyValuePair(Of String, String)("15€",
                                                         "https://www.paypal.com/cgi-bin/webscr?cmd=_s-xclick&hosted_button_id=YOUR_BUTTON_ID_15"))
                ReturnValue.Add(
                    New KeyValuePair(Of String, String)("20€",
                                                         "https://www.paypal.com/cgi-bin/webscr?cmd=_s-xclick&hosted_button_id=YOUR_BUTTON_ID_20"))
                ReturnValue.Add(
                    New KeyValuePair(Of String, String)("25€",
                                                         "https://www.paypal.com/cgi-bin/webscr?cmd=_s-xclick&hosted_button_id=YOUR_BUTTON_ID_25"))
                Return ReturnValue
            End Get
        End Property

        ''' <summary>
        ''' The setter raises no change notification, so a value set from code is not pushed back to
        ''' the view.
        ''' </summary>
        Public Property SelectedDonation As String
            Get
                Return _SelectedDonation
            End Get
            Set(value As String)
                _SelectedDonation = value
            End Set
        End Property

#End Region

#Region "Commands"

        Private Sub CreateCommands()
            ' Both collections are emptied first, so calling this again does not leave an earlier
            ' BtnDonate entry beside the new one.
            Commands.Clear()
            AttachedCommands.Clear()
            ' The caption is looked up under section General and key BtnDonate, with Spenden
            ' passed as the last argument. The command key and the name handed to the command are
            ' the same text that CommandFired compares against.
            Commands.Add("BtnDonate", New Command("BtnDonate", lng.GetValue("General", "BtnDonate", "Spenden"), New RelayCommand(AddressOf CommandFired, Nothing, False)))
        End Sub

        Private Sub CommandFired(sender As Object)
            ' A missing parameter is ignored instead of reaching the cast below.
            If IsNothing(sender) Then Exit Sub
            Dim Value As String = CType(sender, String)
            Select Case Value
                Case "BtnDonate"
                    ' With an empty or whitespace selection the button does nothing.
                    If String.IsNullOrWhiteSpace(SelectedDonation) Then Exit Select
                    Dim Link As String = SelectedDonation

                    ' The link is handed to Process.Start as the file to open, so the system
                    ' decides which program handles it.
                    Process.Start(New ProcessStartInfo(Link))
            End Select
        End Sub

#End Region

#Region "Public Methods"

        ''' <summary>
        ''' Switching to this page triggers no reload here.
        ''' </summary>
        Public Overrides Sub isSwitchToView()

        End Sub

#End Region

    End Class

End Namespace
