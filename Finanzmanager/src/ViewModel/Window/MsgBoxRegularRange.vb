' Backs a dialog that asks over which period a change to a recurring entry should apply, with four
' ranges plus cancel. The constructor registers five commands, all bound to CommandFired. Their
' captions come from lng, with German fallbacks. When a button fires, CommandFired records either
' the chosen range with an Ok result, or Cancel, and then sets CloseView. The caller reads
' GetDialogResult and GetRange once the view has closed.
Imports Microsoft.Practices.Unity
Namespace Finanzmanager.ViewModel.Window
Public Class MsgBoxRegularRange
   Inherits ViewModel.Base.ViewModelBase

#Region "Declaration"
   ''' <summary>
   ''' Starts as Cancel, so a view closed without any button press reports cancellation.
   ''' </summary>
   Private _GetDialogResult As Enums.WindowResults = Enums.WindowResults.Cancel
   Private _GetDatabasePath As String = String.Empty
   ''' <summary>
   ''' Cancel does not touch this field, so after a cancel it still holds ForAll or the range chosen
   ''' last.
   ''' </summary>
   Private _GetRange As Enums.IntervallChangeRange = Enums.IntervallChangeRange.ForAll
#End Region

#Region "Constructor"
   ''' <summary>
   ''' Initialisierung
   ''' </summary>
   ''' <param name="Name">Übergabe des Namens für das ViewModel</param>
   Public Sub New(ByVal Name As String)
      MyBase.New(Name)
      ' Registers the five dialog commands while the view model is being built.
      CreateCommands()
   End Sub
#End Region

#Region "Public Properties"
   ''' <summary>
   ''' Gibt den Hinweistext aus
   ''' </summary>
   ''' <returns></returns>
   Public ReadOnly Property DisplayMessage() As String
      Get
         ' The text comes from lng by section and key, with the German sentence as fallback.
         Return lng.GetValue("MsgBoxRegularRange", "Message", "Sie ändern einen wiederkehrenden Eintrag. Für welchen Zeitraum sollen diese Änderungen übernommen werden?")
      End Get
   End Property

   ''' <summary>
   ''' Dialogrückgabe vom Benutzer
   ''' </summary>
   Public ReadOnly Property GetDialogResult() As Enums.WindowResults
      Get
         Return _GetDialogResult
      End Get
   End Property

   ''' <summary>
   ''' Gibt zurück ob alles oder nur heute und für die Zukunft 
   ''' oder nur für heute angepasst werden soll
   ''' </summary>
   Public ReadOnly Property GetRange() As Enums.IntervallChangeRange
      Get
         Return _GetRange
      End Get
   End Property

#End Region

#Region "Commands and Command functions"
   ''' <summary>
   ''' Verarbeitet die Commands
   ''' </summary>
   ''' <param name="CommandTag"></param>
   Protected Sub CommandFired(ByVal CommandTag As Object)
      Dim strCommand As String = CType(CommandTag, String)
      ' Each Case label matches a key registered in CreateCommands; for example, "BtnToday" gives
      ' range Today and result Ok.
      Select Case strCommand
         Case "BtnCancel"
            _GetDialogResult = Enums.WindowResults.Cancel
         Case "BtnAll"
            _GetRange = Enums.IntervallChangeRange.ForAll
            _GetDialogResult = Enums.WindowResults.Ok
         Case "BtnPastToToday"
            _GetRange = Enums.IntervallChangeRange.TodayToPast
            _GetDialogResult = Enums.WindowResults.Ok
         Case "BtnToday"
            _GetRange = Enums.IntervallChangeRange.Today
            _GetDialogResult = Enums.WindowResults.Ok
         Case "BtnTodayToFuture"
            _GetRange = Enums.IntervallChangeRange.TodayForFuture
            _GetDialogResult = Enums.WindowResults.Ok
      End Select
      ' Any non-null tag closes the view, including one that matches no case, which leaves the
      ' result and range as they were.
      If Not IsNothing(CommandTag) Then
         CloseView = True
      End If
   End Sub

   ''' <summary>
   ''' Erzeugt die Commands
   ''' </summary>
   Private Sub CreateCommands()
      ' The key strings here must match the Case labels in CommandFired, or the button closes the
      ' dialog without setting a result.
      _Commands.Add("BtnAll", New CustomTypes.Command("BtnAll", lng.GetValue("MsgBoxRegularRange", "BtnAll", "Für den gesamten Zeitraum"), New CustomTypes.RelayCommand(AddressOf CommandFired)))
      _Commands.Add("BtnPastToToday", New CustomTypes.Command("BtnPastToToday", lng.GetValue("MsgBoxRegularRange", "BtnPastToToday", "Vergangenheit bis Heute"), New CustomTypes.RelayCommand(AddressOf CommandFired)))
      _Commands.Add("BtnToday", New CustomTypes.Command("BtnToday", lng.GetValue("MsgBoxRegularRange", "BtnToday", "nur für Heute"), New CustomTypes.RelayCommand(AddressOf CommandFired)))
      _Commands.Add("BtnTodayToFuture", New CustomTypes.Command("BtnTodayToFuture", lng.GetValue("MsgBoxRegularRange", "BtnTodayToFuture", "ab Heute für die Zukunft"), New CustomTypes.RelayCommand(AddressOf CommandFired)))
      ' Cancel uses the shared Global caption rather than one specific to this dialog.
      _Commands.Add("BtnCancel", New CustomTypes.Command("BtnCancel", lng.GetValue("Global", "BtnCancel", "Abbrechen"), New CustomTypes.RelayCommand(AddressOf CommandFired)))
   End Sub
#End Region

End Class
End Namespace
