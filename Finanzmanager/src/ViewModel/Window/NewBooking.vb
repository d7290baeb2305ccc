Imports Microsoft.Practices.Unity
Namespace Finanzmanager.ViewModel.Window
Public Class NewBooking
   Inherits ViewModel.Base.ViewModelBase

#Region "Declaration"
   Private _GetDialogResult As Enums.WindowResults = Enums.WindowResults.Close
   Private _ActiveWorkspace As ViewModel.Base.ViewModelBase
   Private _SelectedTabItem As Integer = 0
   Private _Booking As Model.Booking
#End Region

#Region "Constructor"
   ''' <summary>
   ''' Initialisierung
   ''' </summary>
   ''' <param name="Name">Übergabe des Namens für das ViewModel</param>
   Public Sub New(ByVal Name As String)
      MyBase.New(Name)
      CreateCommands()
      ' This goes through the property, so the entry workspace is built at construction.
      SelectedTabItem = 0
   End Sub
#End Region

#Region "Public Properties"
   ''' <summary>
   ''' Aktive Buchung, welche für die weitere Bearbeitung im Workspace genutzt wird.
   ''' </summary>
   Private Property Booking() As Model.Booking
      Get
         Return _Booking
      End Get
      Set(value As Model.Booking)
         _Booking = value
      End Set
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
   ''' Aktives Bearbeitungsfenster
   ''' </summary>
   Public ReadOnly Property ActiveWorkspace() As ViewModel.Base.ViewModelBase
      Get
         Return _ActiveWorkspace
      End Get
   End Property

   ''' <summary>
   ''' gibt den Index des Tabs zurück der angezeigt werden soll, 
   ''' oder steuert welches Workspace angezeigt werden soll, je 
   ''' nach dem welcher Index gesetzt wird
   ''' </summary>
   Public Property SelectedTabItem() As Integer
      Get
         Return _SelectedTabItem
      End Get
      Set(value As Integer)
         ' The handler runs before the field is updated, so it still sees the old index. Setting
         ' the same index again rebuilds the workspace.
         SelectedTabItem_Changed(value)
         _SelectedTabItem = value
         OnPropertyChanged("SelectedTabItem")
      End Set
   End Property
#End Region

#Region "Commands and Command functions"

   ''' <summary>
   ''' Erzeugt die benötigten Commands
   ''' </summary>
   Private Sub CreateCommands()
      'Commands löschen
      _Commands.Clear()

      ' Cancel reuses CloseWindow with no sender, so the result is Abort.
      _Commands.Add("BtnCancel", New CustomTypes.Command("BtnCancel", lng.GetValue("Global", "BtnCancel", "Abbruch"), New CustomTypes.RelayCommand(Sub() CloseWindow(Me, Nothing))))
   End Sub

   ''' <summary>
   ''' Nach dem Wechsel des Workspaces
   ''' </summary>
   ''' <param name="ItemIndex">aktuelles SelectedTabItem</param>
   Private Sub SelectedTabItem_Changed(ItemIndex As Integer)
      Dim objNewBooking As ViewModel.Usercontrols.NewBooking
      Dim objBookingTemplate As ViewModel.Usercontrols.NewBookingTemplate

      'Eigenen Closeevent hier abmelden
      If TypeOf ActiveWorkspace Is ViewModel.Usercontrols.NewBooking Then
         ' Handlers are detached before Dispose so a discarded workspace can no longer close or
         ' save this window.
         RemoveHandler DirectCast(ActiveWorkspace, ViewModel.Usercontrols.NewBooking).CloseViewWithoutSave, AddressOf CloseWindow
         RemoveHandler DirectCast(ActiveWorkspace, ViewModel.Usercontrols.NewBooking).CloseViewWithSave, AddressOf SaveBooking
      ElseIf TypeOf ActiveWorkspace Is ViewModel.Usercontrols.NewBookingTemplate Then
         RemoveHandler DirectCast(ActiveWorkspace, ViewModel.Usercontrols.NewBookingTemplate).TemplateUsed, AddressOf UseTemplate
      End If

      'Aktuellen Workspace freigeben
      If Not IsNothing(ActiveWorkspace) Then
         ActiveWorkspace.Dispose()
      End If

      Select Case ItemIndex
         Case 0 'Neue Buchung
            ' The ParameterOverride supplies the constructor's Name argument.
            objNewBooking = IUContainer.Resolve(Of ViewModel.Usercontrols.NewBooking)(New ParameterOverride("Name", "NewBooking"))
            objNewBooking.TextBoxVerFocused = True

            'EventHandler
            AddHandler objNewBooking.CloseViewWithoutSave, AddressOf CloseWindow
            AddHandler objNewBooking.CloseViewWithSave, AddressOf SaveBooking
            ' Hands over the booking kept when tab 1 was opened, so returning to tab 0 continues
            ' that entry.
            objNewBooking.Booking = Booking

            'Workspace setzen
            _ActiveWorkspace = objNewBooking
            OnPropertyChanged("ActiveWorkspace")
            Exit Select
         Case 1 ' Buchungsvorlage
            'aktuelles Buchungsobjekt sichern
            If Not IsNothing(ActiveWorkspace) Then
               If TypeOf ActiveWorkspace Is ViewModel.Usercontrols.NewBooking Then
                  Booking = DirectCast(ActiveWorkspace, ViewModel.Usercontrols.NewBooking).Booking
               End If
            End If

            objBookingTemplate = IUContainer.Resolve(Of ViewModel.Usercontrols.NewBookingTemplate)(New ParameterOverride("Name", "NewBookingTemplate"))

            'Workspace setzen
            _ActiveWorkspace = objBookingTemplate

            'EventHandler
            AddHandler objBookingTemplate.TemplateUsed, AddressOf UseTemplate

            OnPropertyChanged("ActiveWorkspace")
            Exit Select
      End Select
   End Sub

#End Region

#Region "Event functions"

   ''' <summary>
   ''' Setzt die Kategorie, die Beschreibung, den Verwendungszweck, sowie die Checkbox auf Shortcut für das ContentControl und wechselt in 
   ''' das ContentControl für neue Buchungen
   ''' </summary>
   ''' <param name="sender">Übergebender Sender</param>
   ''' <param name="e">Übergabe der Eventobjekte</param>
   Private Sub UseTemplate(ByVal sender As Object, ByVal e As CustomTypes.EventArgs)
      Dim objTemplate As Model.Booking = DirectCast(sender, ViewModel.Usercontrols.NewBookingTemplate).SelectedTemplate
      Dim objNewBookingViewModel As ViewModel.Usercontrols.NewBooking
      Dim objResolve As IUnityContainer

      ' Aktuelle Buchung löschen
      If Not IsNothing(Booking) Then
         ' Drops the kept booking so the template's data is not mixed with an earlier entry.
         Booking = Nothing
      End If

      'zu Neuer Buchung wechseln
      _SelectedTabItem = 0
      OnPropertyChanged("SelectedTabItem")

      'neues Buchungsfenster anzeigen
      objResolve = IUContainer
      objNewBookingViewModel = objResolve.Resolve(Of ViewModel.Usercontrols.NewBooking)(New ParameterOverride("Name", "NewBooking"))

      With objNewBookingViewModel
         ' Only descriptive fields and accounts are copied. Amount and date come from the new
         ' booking, since templates are stored with amount zero.
         .Booking.Kind = objTemplate.Kind
         .Booking.Purpose = objTemplate.Purpose
         .Booking.Notice = objTemplate.Notice
         .Booking.IsOffsetBooking = objTemplate.IsOffsetBooking
         .Booking.BankAccountID = objTemplate.BankAccountID
         .Booking.OffsetBankAccountID = objTemplate.OffsetBankAccountID

         ' If the template's category no longer exists in the loaded categories, CategoryID
         ' becomes 0.
         Dim CatVM As Model.Category = Classes.Functions.Common.FindCategory(objTemplate.CategoryID, ProgramInfo.Categories.ToList)

         .Booking.CategoryID = If(Not IsNothing(CatVM), CatVM.ID, 0)
         ' Focus goes to the amount, as the template has filled the other fields.
         .FocusTextBoxAmount = True
      End With

      'Aktuellen Workspace freigeben
      If Not IsNothing(ActiveWorkspace) Then
         ActiveWorkspace.Dispose()
      End If

      'Workspace setzen
      _ActiveWorkspace = objNewBookingViewModel
      OnPropertyChanged("ActiveWorkspace")

      'EventHandler
      AddHandler objNewBookingViewModel.CloseViewWithoutSave, AddressOf CloseWindow
      AddHandler objNewBookingViewModel.CloseViewWithSave, AddressOf SaveBooking
   End Sub

   ''' <summary>
   ''' erzeugt eine neue Buchung
   ''' </summary>
   ''' <param name="sender">Übergebender Sender</param>
   ''' <param name="e">Übergabe der Eventobjekte</param>
   Private Sub SaveBooking(ByVal sender As Object, ByVal e As CustomTypes.EventArgs)
      Dim objBuchung As Model.Booking = DirectCast(sender, ViewModel.Usercontrols.NewBooking).Booking
      Dim objOffsetBooking As Model.Booking = Nothing
      Dim boolCreateTemplate As Boolean = DirectCast(sender, Finanzmanager.ViewModel.Usercontrols.NewBooking).UseAsTemplate
      Dim strMessage As String

      ' An invalid booking only shows a message. Nothing is saved and the window stays open.
      If Not objBuchung.IsValid Then
         strMessage = Classes.Functions.Common.ReplaceString(
                     lng.GetValue("Global", "NewBookingError", "Es wurde nicht alles korrekt ausgefüllt." &
                                  "Bitte achten Sie darauf dass kein Feld leer ist oder die Kategorie nicht den Wert " &
                                  """#Placeholder#"" enthält."), "#Placeholder#",
                                   lng.GetValue("Global", "CategoryErrorItem", "Bitte erst anlegen"))

         MsgBox(strMessage, MsgBoxStyle.OkOnly)
         Exit Sub
      End If

      'Buchung einfügen
      Using objController As Controller.Database.Content.Bookings = IUContainer.Resolve(Of Controller.Database.Content.Bookings)()
         With objController
            ' The month comes from the booking date, e.g. 15 March gives 3. If the insert fails,
            ' the window stays open with its result unchanged.
            If .InsertInto(DatabaseInfo.Connection, CByte(objBuchung.Date.Month), objBuchung) Then

               'Prüfen ob die Buchung eine Verrechnunggegenbuchung hat und diese einfügen
               If objBuchung.IsOffsetBooking AndAlso objBuchung.OffsetBankAccountID > 0 Then
                  ' Copies the booking. It is created before the amount is cleared below, so the
                  ' offset booking keeps the full amount.
                  objOffsetBooking = New Model.Booking(objBuchung)
                  ' Links back to the inserted booking's ID, or to RegularBookingID for a regular
                  ' booking.
                  objOffsetBooking.OffsetBookingID = If(Not objBuchung.IsRegular, objBuchung.ID, objBuchung.RegularBookingID)
                  ' Accounts are swapped, e.g. account 3 with offset 7 becomes account 7 with
                  ' offset 3.
                  objOffsetBooking.BankAccountID = objBuchung.OffsetBankAccountID
                  objOffsetBooking.OffsetBankAccountID = objBuchung.BankAccountID
                  ' "Ausgabe" turns into "Einnahmen". Any other kind turns into "Ausgabe".
                  objOffsetBooking.Kind = If(objBuchung.Kind = "Ausgabe", "Einnahmen", "Ausgabe")

                  .InsertInto(DatabaseInfo.Connection, objBuchung.Month, objOffsetBooking)
               End If

               'Prüfen ob die Buchung als Vorlage übernommen werden soll
               If boolCreateTemplate Then
                  ' Templates are stored without an amount. This changes the already inserted
                  ' booking object.
                  objBuchung.Amount = Decimal.Zero

                  IUContainer.Resolve(Of Controller.Database.Content.Templates)().InsertInto(DatabaseInfo.Connection, New Model.BookingTemplate(objBuchung))

               End If
               ' Reloads all content so the new rows are visible elsewhere.
               IUContainer.Resolve(Of Controller.ContentReader)().ReadAll()

               ' Ok is only set after the main booking was inserted.
               _GetDialogResult = Enums.WindowResults.Ok
               'Fenster schließen
               CloseView = True
            End If
         End With
      End Using
   End Sub

   ''' <summary>
   ''' Funktion zum Schließen des Fensters
   ''' </summary>
   ''' <param name="sender">Auslöser des Events</param>
   ''' <param name="e">Argumente des Events</param>
   Private Sub CloseWindow(ByVal sender As Object, ByVal e As CustomTypes.EventArgs)
      _GetDialogResult = Enums.WindowResults.Abort
      'Fenster schließen
      CloseView = True
   End Sub
#End Region

#Region "Public Functions"

   ''' <summary>
   ''' Setzt eine Buchung als Initialisierungsvorlage für das Workspace
   ''' </summary>
   ''' <param name="InitialBooking">Buchung welche die Daten des Workspaces vorgibt</param>
   Public Sub InitializeBooking(ByVal InitialBooking As Model.Booking)
      Dim objNewBookingViewModel As ViewModel.Usercontrols.NewBooking
      Dim objResolve As IUnityContainer

      'neues Buchungsfenster anzeigen
      If Not IsNothing(ActiveWorkspace) Then
         ' Only a workspace of exactly the NewBooking type is disposed here.
         If ActiveWorkspace.GetType Is GetType(ViewModel.Usercontrols.NewBooking) Then
            ActiveWorkspace.Dispose()
         End If
      End If
      objResolve = IUContainer
      objNewBookingViewModel = objResolve.Resolve(Of ViewModel.Usercontrols.NewBooking)(New ParameterOverride("Name", "NewBooking"))

      'Auf Initiale Vorlage prüfen
      If Not IsNothing(InitialBooking) Then
         ' With Nothing, the booking created by the new view model is kept.
         objNewBookingViewModel.Booking = InitialBooking
      End If

      'Focus für das Tab "Neue Buchung" setzen
      objNewBookingViewModel.TextBoxVerFocused = True

      'Eventhandler anmelden
      AddHandler objNewBookingViewModel.CloseViewWithoutSave, AddressOf CloseWindow
      AddHandler objNewBookingViewModel.CloseViewWithSave, AddressOf SaveBooking

      'Objekt an Workspace übergeben
      _ActiveWorkspace = objNewBookingViewModel

      'Propertychange auslösen
      OnPropertyChanged("ActiveWorkspace")

   End Sub

#End Region

End Class
End Namespace
