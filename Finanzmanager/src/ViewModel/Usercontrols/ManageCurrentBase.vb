' Shared base for the regular-booking management views: it holds the HideOldValues switch and the
' current selection, and builds the button and double-click commands, while derived classes decide
' what RegularBookings contains. Add and double-click both open an EditRegularBooking dialog
' resolved from the Unity container. When that dialog raises CloseViewWithSave,
' NeuenEintragSpeichern or ÄnderungenSpeichern call the RegularBooking controller and then
' ContentReader.ReadAll to reload the shown data.
Imports System.Collections.ObjectModel
Imports Finanzmanager.ViewModel.Base
Imports Finanzmanager.Model
Imports Finanzmanager.CustomTypes
Imports Microsoft.Practices.Unity

Namespace Finanzmanager.ViewModel.Usercontrols
  Public MustInherit Class ManageCurrentBase
    Inherits ViewModelBase


#Region "Properties"
    Sub New(ByVal Name As String)
      MyBase.New(Name)
      CreateCommands()
    End Sub


    ''' <summary>
    ''' True by default, so the list starts without expired entries.
    ''' </summary>
    Private _HideOldValues As Boolean = True
    Public Property HideOldValues As Boolean
      Get
        Return _HideOldValues
      End Get
      Set(ByVal value As Boolean)
        _HideOldValues = value

        OnPropertyChanged("HideOldValues")
        ' RegularBookings is computed from this flag, so the view must be told to re-read it as
        ' well.
        OnPropertyChanged("RegularBookings")
      End Set
    End Property


    Public MustOverride ReadOnly Property RegularBookings As ObservableCollection(Of RegularBooking)

    Private _Selected As RegularBooking
    Public Property Selected As RegularBooking
      Get
        Return _Selected
      End Get
      Set(ByVal value As RegularBooking)
        ' No change notification is raised here; the delete command's CanExecute reads Selected
        ' directly each time it is evaluated.
        _Selected = value
      End Set
    End Property

#End Region


#Region "Commands"
    Private Sub CreateCommands()
      ' Clearing first leaves only the commands registered below, keyed by the same tags that
      ' CommandFired switches on.
      _Commands.Clear()
      _AttachedCommands.Clear()

      'Commands mit Parameter
      _Commands.Add("BtnAdd", New Command("BtnAdd", lng.GetValue("Global", "BtnAdd", "Hinzufügen"), _
                                            New RelayCommand(AddressOf CommandFired, Nothing, False)))

      ' Delete can run only while a booking is selected.
      _Commands.Add("BtnDelete", New Command("BtnDelete", lng.GetValue("Global", "Delete", "Löschen"), _
                                            New RelayCommand(AddressOf CommandFired, _
                                                             Function() Not IsNothing(Selected), False)))

      _Commands.Add("BtnClose", New Command("BtnClose", lng.GetValue("Global", "BtnClose", "Beenden"), _
                                            New RelayCommand(AddressOf CommandFired, Nothing, False)))

      ' Handles a double-click on a list row and is disabled while RegularBookings is empty. With
      ' HideOldValues on, each CanExecute check builds the filtered list anew.
      _AttachedCommands.Add("LvstDbl", New AttachedCommandBehavior.SimpleCommand With {
                            .ExecuteDelegate = AddressOf ListViewItemDoubleClick,
                            .CanExecuteDelegate = Function() RegularBookings.Count > 0})
    End Sub


    Private Sub CommandFired(ByVal CommandTag As Object)
      ' Tags other than the three below fall through without any effect.
      If IsNothing(CommandTag) Then Exit Sub

      Select Case CStr(CommandTag)
        Case "BtnClose"
          CloseView = True

        Case "BtnDelete"
          IUContainer.Resolve(Of Controller.RegularBooking).DeleteRegular(Selected)

        Case "BtnAdd"
          'neuen Wert anlegen
          Dim Client As ViewModel.Window.EditRegularBooking = _
              IUContainer.Resolve(Of ViewModel.Window.EditRegularBooking)(New ParameterOverride("Name", _
                                                          lng.GetValue("ManageCurrent", "NewCurrent", "Neue laufende Einnahme oder Ausgabe anlegen")))

          ' Saving happens in NeuenEintragSpeichern when the dialog raises CloseViewWithSave.
          AddHandler Client.CloseViewWithSave, AddressOf NeuenEintragSpeichern

          Dim WController As Classes.Helper.View.WindowController = IUContainer.Resolve(Of Classes.Helper.View.WindowController)
          WController.ShowDialog(Client, Nothing)

      End Select
    End Sub

    Private Sub ÄnderungenSpeichern(ByVal sender As Object, ByVal e As CustomTypes.EventArgs)
      Try
        Dim Window As ViewModel.Window.EditRegularBooking = CType(sender, ViewModel.Window.EditRegularBooking)

        ' ReadAll reloads the displayed data only when CompareTwoRegular returns True.
        If IUContainer.Resolve(Of Controller.RegularBooking).CompareTwoRegular(Window.OriginalEintrag, Window.EditEintrag) Then
          'ContentReader einmal ausführen, um es im UI zu ändern
          IUContainer.Resolve(Of Controller.ContentReader).ReadAll()
        End If

      Catch exc As Exception
        MsgBox(exc.Message)
        Application.GlobalExceptionHandler(exc)
      End Try
    End Sub


    Private Sub NeuenEintragSpeichern(ByVal sender As Object, ByVal e As CustomTypes.EventArgs)
      Try
        Dim Client As ViewModel.Window.EditRegularBooking = CType(sender, ViewModel.Window.EditRegularBooking)

        ' A failed write is turned into an exception so that the Catch below reports it like any
        ' other error, and CheckAndWriteRegular is skipped.
        If Not IUContainer.Resolve(Of Controller.RegularBooking).WriteNewRegular(Client.EditEintrag) Then
          Throw New Exception(lng.GetValue("ManageCurrent", "SaveError", "Leider ist beim Speichern ein Fehler aufgetreten."))
        End If
        IUContainer.Resolve(Of Controller.RegularBooking).CheckAndWriteRegular(ProgramInfo.CurrentUser)

      Catch exc As Exception
        MsgBox(exc.Message)
        Application.GlobalExceptionHandler(exc)
        ' Exit Sub does not skip Finally, so ReadAll runs both on success and after an error.
        Exit Sub
      Finally
        IUContainer.Resolve(Of Controller.ContentReader).ReadAll()
      End Try
    End Sub

    Private Sub ListViewItemDoubleClick(ByVal Item As Object)
      If IsNothing(Item) Then Exit Sub

      Dim R As RegularBooking = CType(Item, RegularBooking)

      'Die Liste ist Anhand von Ausgabe bzw. Einnahme sortiert. Der Titel soll den Typ enthalten.
      Dim WindowTitle As String = String.Empty
      ' Any Kind other than "Ausgabe" gets the revenue title.
      If R.Kind = "Ausgabe" Then
        WindowTitle = lng.GetValue("ManageCurrent", "EditCurrentExp", "Laufende Ausgabe bearbeiten")
      Else
        WindowTitle = lng.GetValue("ManageCurrent", "EditCurrentRev", "Laufende Einnahme bearbeiten")
      End If

      Dim Client As ViewModel.Window.EditRegularBooking = IUContainer.Resolve(Of ViewModel.Window.EditRegularBooking) _
        (New ParameterOverride("Name", WindowTitle))

      With Client
        ' The dialog receives the booking as read from the database by RegularBookingID, not the
        ' object from the list.
        .Booking = IUContainer.Resolve(Of Controller.Database.Content.Regular).GetSingleContent(DatabaseInfo.Connection, ProgramInfo.CurrentUser, R.RegularBookingID)
      End With

      ' Edits are saved through ÄnderungenSpeichern, which compares the original and the edited
      ' entry.
      AddHandler Client.CloseViewWithSave, AddressOf ÄnderungenSpeichern

      Dim WController As Classes.Helper.View.WindowController = IUContainer.Resolve(Of Classes.Helper.View.WindowController)
      WController.ShowDialog(Client, Nothing)
    End Sub
#End Region


  End Class

End Namespace
