' Drives the bookings workspace: a list of the selected month's bookings, filtered by two
' check-box trees (categories and bank accounts) and by an optional keyword search. The ribbon
' commands open the new, edit, copy and delete dialogs. Their save handlers write to the database
' and then call ContentReader.ReadAll. When the repository reports an update, both trees are
' rebuilt and keep the user's check marks. New categories and accounts come in checked, and then
' the filter and the list are rebuilt. ShowBookings fills ShownBookings, and ChangeCollectionView
' sets a filter on that collection's default view, so what the user sees is the result of both.
Imports Microsoft.Practices.Unity
Imports Caliburn.Micro
Imports FM.Logging
Imports Finanzmanager.CustomTypes
Imports Finanzmanager.Model
Imports Finanzmanager.Classes
Imports Finanzmanager.Classes.Functions
Imports Finanzmanager.Classes.Helper.View
Imports Finanzmanager.Controller
Imports Finanzmanager.Controller.Database
Imports Finanzmanager.Controller.Database.Content
Imports Finanzmanager.Enums
Imports Finanzmanager.Repositories
Imports Finanzmanager.ViewModel.Control
Imports Finanzmanager.ViewModel.Window
Imports Finanzmanager.ViewModel.Interfaces
Imports System.Threading
Imports System.Windows.Data
Imports System.Windows.Media
Imports System.ComponentModel

Namespace Finanzmanager.ViewModel.Usercontrols
    Public Class Bookings : Inherits WorkspaceBase

#Region "Declarations"
        Private _BtnEditIsEnabled As Boolean = False
        Private _BtnDeleteIsEnabled As Boolean = False
        ''' <summary>
        ''' Backing field for SelectAllCategories; it starts True because the constructor builds the
        ''' category tree with every item checked.
        ''' </summary>
        Private _SelectAllCategories As Boolean = True
        Private _SelectAllBankAccounts As Boolean = True
        ''' <summary>
        ''' The collection the list binds to. ShowBookings and the search callback refill it in
        ''' place, and ChangeCollectionView sets a filter on its default view.
        ''' </summary>
        Private _ShownBookings As New ObservableCollection(Of Booking)
#End Region

#Region "Property"
        ''' <summary>
        ''' Chooses the path in ShowBookings. While True, the list is filled from the Search
        ''' controller using _SearchText instead of from ProgramInfo.MonthBookings.
        ''' </summary>
        Private _InSearch As Boolean = False
        Private _SearchText As String = String.Empty

        ''' <summary>
        ''' The Search instance whose SearchCompleted handler is attached. It is kept so that the
        ''' handler can be detached before a new search starts.
        ''' </summary>
        Private _SearchController As Search

        ''' <summary>
        ''' Category tree: one item per top-level category with its children as sub-items, each
        ''' tagged with its ID as a string. GetSelectedIds reads the IDs back from the tags.
        ''' </summary>
        Public Property TrvCategories As New ObservableCollection(Of TreeItem)
        Public Property TrvBankAccounts As New ObservableCollection(Of TreeItem)

        ''' <summary>
        ''' Sets IsChecked on the top-level tree items only, then stores the flag and raises the
        ''' change. The children are not touched directly here.
        ''' </summary>
        Public Property SelectAllCategories As Boolean
            Get
                Return _SelectAllCategories
            End Get
            Set(ByVal value As Boolean)
                If value Then
                    TrvCategories.ToList.ForEach(Sub(Child) Child.IsChecked = True)
                Else
                    TrvCategories.ToList.ForEach(Sub(Child) Child.IsChecked = False)
                End If
                _SelectAllCategories = value
                OnPropertyChanged("SelectAllCategories")
            End Set
        End Property
        Public Property SelectAllBankAccounts As Boolean
            Get
                Return _SelectAllBankAccounts
            End Get
            Set(ByVal value As Boolean)
                If value Then
                    TrvBankAccounts.ToList.ForEach(Sub(item) item.IsChecked = True)
                Else
                    TrvBankAccounts.ToList.ForEach(Sub(item) item.IsChecked = False)
                End If
                _SelectAllBankAccounts = value
                OnPropertyChanged("SelectAllBankAccounts")
            End Set
        End Property
        Public Property ShownBookings As ObservableCollection(Of Booking)
            Get
                Return _ShownBookings
            End Get
            Set(ByVal value As ObservableCollection(Of Booking))
                _ShownBookings = value
                OnPropertyChanged("ShownBookings")
            End Set
        End Property
        Public Property SelectedBooking As Booking
        ''' <summary>
        ''' Gate for the edit, copy and delete commands: False with no selection or when the
        ''' carryover row is selected. These commands' handlers are reached with SelectedBooking set
        ''' and not a carryover.
        ''' </summary>
        Private ReadOnly Property CanEdit As Boolean
            Get
                If IsNothing(SelectedBooking) Then Return False
                If SelectedBooking.IsCarryOver Then Return False
                Return True
            End Get
        End Property

#End Region

#Region "Constructor"
        ''' <summary>
        ''' Commands come first so the bindings find them. The CollectionChanged handlers are
        ''' attached before the trees are built, so the Clear and Add calls during building already
        ''' raise PropertyChanged for both tree properties.
        ''' </summary>
        Public Sub New(ByVal Name As String)
            MyBase.New(Name)
            CreateCommands()
            AddHandler TrvCategories.CollectionChanged, AddressOf TrvCategories_Changed
            AddHandler TrvBankAccounts.CollectionChanged, AddressOf TrvBankAccounts_Changed

            CreateTrvCategories(True)
            CreateTrvBankAccounts(True)
        End Sub
#End Region

#Region "Create Commands"
        ''' <summary>
        ''' Rebuilds both command tables from scratch. Keys such as "RibbonBtnEditBooking" are the
        ''' names the view looks them up by, so renaming a key breaks that binding.
        ''' </summary>
        Private Sub CreateCommands()
            Commands.Clear()
            AttachedCommands.Clear()
            ' Double-click can only run while the month has at least one booking. The handler
            ' still checks SelectedBooking itself.
            AttachedCommands.Add("ListviewDoubleClick", New AttachedCommandBehavior.SimpleCommand() With {.ExecuteDelegate = AddressOf ListViewItemDoubleClicked,
                                                                                                          .CanExecuteDelegate = Function() (ProgramInfo.MonthBookings.Count > 0)})
            AttachedCommands.Add("SearchBookings", New AttachedCommandBehavior.SimpleCommand() With {.ExecuteDelegate = AddressOf SearchEventFired})

            Commands.Add("RibbonBtnNewBooking", New Command(Me,
                                                            lng.GetValue("Global", "New", "Neu"),
                                                            New RelayCommand(Sub() NewBooking)))

            Commands.Add("RibbonBtnEditBooking", New Command(Me,
                                                             lng.GetValue("Global", "Edit", "Bearbeiten"),
                                                             New RelayCommand(AddressOf EditBooking,
                                                                              Function() CanEdit)))
            Commands.Add("RibbonBtnCopyBooking", New Command(Me,
                                                             lng.GetValue("Global", "Copy", "Kopieren"),
                                                             New RelayCommand(AddressOf CopyBooking,
                                                                              Function() CanEdit)))
            Commands.Add("RibbonBtnDeleteBooking", New Command(Me,
                                                               lng.GetValue("Global", "Delete", "Löschen"),
                                                               New RelayCommand(AddressOf DeleteBooking,
                                                                                Function() CanEdit)))
            Commands.Add("RibbonBtnPrint", New Command(Me,
                                                       "",
                                                       New RelayCommand(AddressOf PrintBookings)))

            ' The sender passed at execution is the key of a column in ProgramSetting.ShowColumns.
            ' ShowColumnsChanged uses it both as the lookup key and as the last part of the XML
            ' path.
            Commands.Add("ColumnShowChanged", New Command("ColumnShowChanged",
                                                          "",
                                                          New RelayCommand(AddressOf ShowColumnsChanged)))
        End Sub


        ''' <summary>
        ''' Stores the current Show flag of one list column under
        ''' Finanzmanager/Settings/ListView/Columns/&lt;key&gt;. A failing lookup or write is
        ''' ignored, so toggling a column does not show an error.
        ''' </summary>
        Private Sub ShowColumnsChanged(sender As Object)
            If IsNothing(sender) Then Return
            Try
                WriteValueToXml("Finanzmanager/Settings/ListView/Columns/" & CStr(sender), "Show", ProgramSetting.ShowColumns(sender).Show.ToString)
            Catch ex As Exception

            End Try
        End Sub
#End Region

#Region "Event Handler"
        ''' <summary>
        ''' When the month's booking set is replaced, the old selection no longer refers to a shown
        ''' row, so it is cleared.
        ''' </summary>
        Private Sub ProgrammInfos_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles _ProgramInfos.PropertyChanged
            If e.PropertyName = "MonthBookings" Then
                SelectedBooking = Nothing
            End If
        End Sub
        ''' <summary>
        ''' An empty or missing search text ends search mode; any other text switches the list to
        ''' search results. In both cases the list is rebuilt at once.
        ''' </summary>
        Private Sub SearchEventFired(ByVal Value As Object)
            If IsNothing(Value) OrElse String.IsNullOrEmpty(Value.ToString) Then
                _InSearch = False
                _SearchText = String.Empty
            Else
                _InSearch = True
                _SearchText = Value.ToString
            End If
            ShowBookings()
        End Sub
        ''' <summary>
        ''' Same edit path as the ribbon button, reached by double-clicking a row.
        ''' </summary>
        Private Sub ListViewItemDoubleClicked(ByVal sender As Object)
            If IsNothing(SelectedBooking) Then Return
            EditBooking(SelectedBooking, "Edit", lng.GetValue("EditBooking", "TitleEdit", "Einnahme oder Ausgabe bearbeiten"))
        End Sub

        ''' <summary>
        ''' Builds two levels: categories and their direct children. With InitialSelected True every
        ''' item is checked. Otherwise an item is checked only if its ID is in ToSelect; for
        ''' example, ToSelect {0,3,9} checks 3 and 9 and leaves 4 unchecked. Every item's
        ''' CheckedChanged is routed to ChangeCollectionView, so each check or uncheck re-filters
        ''' the list.
        ''' </summary>
        Private Sub CreateTrvCategories(InitialSelected As Boolean, Optional ByVal ToSelect As List(Of Integer) = Nothing)
            If IsNothing(ToSelect) Then ToSelect = New List(Of Integer)
            TrvCategories.Clear()
            For Each lCategory As Category In ProgramInfo.Categories
                Dim lTreeItem As New TreeItem(lCategory.Name) With {
                    .IsChecked = If(InitialSelected = False, ToSelect.Contains(lCategory.ID), True),
                    .Tag = lCategory.ID.ToString,
                    .IsExpanded = False}
                TrvCategories.Add(lTreeItem)
                AddHandler lTreeItem.CheckedChanged, AddressOf ChangeCollectionView
                For Each lChild As Category In lCategory.Children
                    Dim tChildTreeItem As New TreeItem(lChild.Name) With {
                        .IsChecked = If(InitialSelected = False, ToSelect.Contains(lChild.ID), True),
                        .Tag = lChild.ID.ToString}
                    AddHandler tChildTreeItem.CheckedChanged, AddressOf ChangeCollectionView
                    lTreeItem.Children.Add(tChildTreeItem)
                Next
                ' Initialize runs after all children have been added to the parent item.
                lTreeItem.Initialize()
            Next
        End Sub
        Private Sub TrvCategories_Changed(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
            OnPropertyChanged("TrvCategories")
        End Sub

        ''' <summary>
        ''' The first item, tagged "-1", stands for bookings with no account assignment. It takes
        ''' part in ToSelect like any account ID.
        ''' </summary>
        Private Sub CreateTrvBankAccounts(ByVal InitialSelected As Boolean, Optional ByVal ToSelect As List(Of Integer) = Nothing)
            If IsNothing(ToSelect) Then ToSelect = New List(Of Integer)
            TrvBankAccounts.Clear()
            With TrvBankAccounts
                Dim tTreeItem As New TreeItem(lng.GetValue("Bookings", "TrvWithoutBankAccount", "ohne Kontozuweisung")) With {
                    .IsChecked = If(InitialSelected = False, ToSelect.Contains(-1), True),
                    .Tag = "-1",
                    .IsExpanded = False}
                .Add(tTreeItem)

                For Each lBankAccount As BankAccount In ProgramInfo.BankAccounts
                    ' Accounts flagged IsBalance get no tree item, so they can be neither chosen
                    ' nor shown as filter entries.
                    If lBankAccount.IsBalance Then Continue For
                    Dim lBankAccountNodeToAttach As New TreeItem(lBankAccount.Name) With {
                        .IsChecked = If(InitialSelected = False, ToSelect.Contains(lBankAccount.ID), True),
                        .Tag = lBankAccount.ID.ToString, .IsExpanded = False}
                    .Add(lBankAccountNodeToAttach)
                Next
            End With
            ' Handlers are attached after the list is complete, covering the "-1" item and every
            ' account item alike.
            TrvBankAccounts.ForEach(Sub(lTreeItem As TreeItem) AddHandler lTreeItem.CheckedChanged, AddressOf ChangeCollectionView)
        End Sub
        Private Sub TrvBankAccounts_Changed(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
            OnPropertyChanged("TrvBankAccounts")
        End Sub

        ''' <summary>
        ''' Opens the matching edit dialog for one booking. Carryover rows are refused with a
        ''' message. For a booking from a regular series, the user picks between editing the whole
        ''' series and editing just this month's entry. The save handler is attached only when Job
        ''' is "Edit"; any other Job value opens the dialog without saving. Any exception is shown
        ''' and passed to the global handler.
        ''' </summary>
        Private Sub EditBooking(ByVal Booking As Booking, ByVal Job As String, ByVal WindowTitle As String)
            Try
                If Booking.IsCarryOver Then
                    MsgBox(lng.GetValue("Bookings", "CarryoverNotEditable", "Der Übertrag des Vormonats kann nicht geändert werden."), MsgBoxStyle.Exclamation)
                    Return
                End If

                Dim lWindowController As WindowController = IUContainer.Resolve(Of WindowController)()
                ' Answering Yes loads the stored series by RegularBookingID into the series dialog
                ' and returns after it closes. Answering No falls through to the single-entry
                ' dialog below.
                If Booking.IsRegular Then
                    If MsgBox(lng.GetValue("Bookings", "EditSeries", "Möchten Sie die Serie bearbeiten?"), MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                        Dim lEditRegularBooking As EditRegularBooking = IUContainer.Resolve(Of EditRegularBooking)(New ParameterOverride("Name", WindowTitle))
                        With lEditRegularBooking
                            .Booking = IUContainer.Resolve(Of Regular).GetSingleContent(DatabaseInfo.Connection, ProgramInfo.CurrentUser, Booking.RegularBookingID)
                            .UniqueID = Booking.UniqueID
                        End With
                        Select Case Job
                            Case "Edit"
                                AddHandler lEditRegularBooking.CloseViewWithSave, AddressOf SaveRegularBooking
                        End Select
                        lWindowController.ShowDialog(lEditRegularBooking)
                        Return
                    End If
                End If
                ' The dialog gets a new Booking built from the selected one. The title field is
                ' locked, and the offset option is only offered for bookings that are not part of
                ' a series.
                Dim lEditBooking As EditBooking = IUContainer.Resolve(Of EditBooking)(New ParameterOverride("Name", WindowTitle))
                With lEditBooking
                    .Booking = New Booking(Booking)
                    .IsTitleEnabled = False
                    .IsOffsetBookingEnabled = If(Booking.IsRegular = False, True, False)
                End With
                Select Case Job
                    Case "Edit"
                        AddHandler lEditBooking.CloseViewWithSave, AddressOf SaveBooking
                End Select
                lWindowController.ShowDialog(lEditBooking)
            Catch ex As Exception
                MsgBox(ex.Message, MsgBoxStyle.Exclamation)
                Application.GlobalExceptionHandler(CreateNewException("Function [EintragBearbeiten] Class [ViewModelRevExpenPage]", ex))
            End Try
        End Sub
        ''' <summary>
        ''' Writes an edited booking and keeps its counterpart booking in step. The counterpart is
        ''' found through the "UmbuchungID" column: by the series ID plus the same month for series
        ''' bookings, or by the booking's own ID otherwise. The main booking is always updated by ID
        ''' afterwards, then all content is reloaded.
        ''' </summary>
        Private Sub SaveBooking(ByVal sender As Object, ByVal e As EventArgs)
            Dim lBooking As Booking = DirectCast(sender, EditBooking).Booking
            Dim lBookings As Controller.Database.Content.Bookings = IUContainer.Resolve(Of Controller.Database.Content.Bookings)
            If IsNothing(lBooking) Then Return

            Dim tUmbuchung As Booking = Nothing
            Dim tUmbuchungsID As Integer = 0
            ' Offset with a target account: the counterpart mirrors the booking. Example: booking
            ' 42 on account 3, offset account 5, Kind "Ausgabe" becomes a counterpart on account
            ' 5, offset account 3, Kind "Einnahmen", OffsetBookingID 42.
            If lBooking.IsOffsetBooking AndAlso lBooking.OffsetBankAccountID > 0 Then
                If lBooking.IsRegular Then
                    tUmbuchung = IUContainer.Resolve(Of Controller.Database.Content.Bookings).FindAll(DatabaseInfo.Connection, "UmbuchungID", lBooking.RegularBookingID) _
                                                                                             .Find(Function(lRegularBooking As Booking) lRegularBooking.Month = lBooking.Month)
                Else
                    tUmbuchung = IUContainer.Resolve(Of Controller.Database.Content.Bookings).FindAll(DatabaseInfo.Connection, "UmbuchungID", lBooking.ID) _
                                                                                             .FirstOrDefault
                End If
                ' The ID of an existing counterpart is kept so that it is updated in place. ID 0
                ' means none exists yet, which leads to an insert below.
                tUmbuchungsID = If(IsNothing(tUmbuchung), 0, tUmbuchung.ID)
                tUmbuchung = New Booking(lBooking)
                With tUmbuchung
                    .ID = tUmbuchungsID
                    .OffsetBookingID = If(lBooking.IsRegular, lBooking.RegularBookingID, lBooking.ID)
                    .BankAccountID = lBooking.OffsetBankAccountID
                    .OffsetBankAccountID = lBooking.BankAccountID
                    ' Only "Ausgabe" maps to "Einnahmen"; every other Kind value maps to
                    ' "Ausgabe".
                    .Kind = If(lBooking.Kind = "Ausgabe", "Einnahmen", "Ausgabe")
                End With
                ' An ID above 0 means an existing counterpart row is overwritten; otherwise a new
                ' row is inserted into the booking's month.
                If tUmbuchung.ID > 0 Then 'Update
                    lBookings.Update(DatabaseInfo.Connection, tUmbuchung, "ID=" & tUmbuchung.ID.ToString)
                Else
                    lBookings.InsertInto(DatabaseInfo.Connection, lBooking.Month, tUmbuchung)
                End If
            ElseIf lBooking.IsOffsetBooking AndAlso lBooking.OffsetBankAccountID <= 0 Then
                ' The offset flag is set but no target account is chosen: any counterpart found is
                ' deleted, and nothing is created.
                If lBooking.IsRegular Then
                    tUmbuchung = IUContainer.Resolve(Of Controller.Database.Content.Bookings).FindAll(DatabaseInfo.Connection, "UmbuchungID", lBooking.RegularBookingID) _
                                                                                             .Find(Function(lRegularBooking As Booking) lRegularBooking.Month = lBooking.Month)
                Else
                    tUmbuchung = IUContainer.Resolve(Of Controller.Database.Content.Bookings).FindAll(DatabaseInfo.Connection, "UmbuchungID", lBooking.ID) _
                                                                                             .FirstOrDefault
                End If
                If Not IsNothing(tUmbuchung) Then
                    lBookings.Delete(DatabaseInfo.Connection, "ID=" & tUmbuchung.ID.ToString)
                End If
            End If

            ' Runs for every saved booking, whether or not it is an offset booking.
            lBookings.Update(DatabaseInfo.Connection, lBooking, "ID=" & lBooking.ID.ToString)
            IUContainer.Resolve(Of ContentReader).ReadAll()
        End Sub

        ''' <summary>
        ''' The content is reloaded only when CompareTwoRegular returns True for the original and
        ''' the edited series. Errors are shown and passed to the global handler.
        ''' </summary>
        Private Sub SaveRegularBooking(ByVal sender As Object, ByVal e As EventArgs)
            Try
                Dim lEditRegularBooking As EditRegularBooking = DirectCast(sender, EditRegularBooking)
                If IUContainer.Resolve(Of Controller.RegularBooking).CompareTwoRegular(lEditRegularBooking.OriginalEintrag, lEditRegularBooking.EditEintrag) Then
                    IUContainer.Resolve(Of ContentReader).ReadAll()
                End If
            Catch ex As Exception
                MsgBox(ex.Message)
                Application.GlobalExceptionHandler(ex)
            End Try
        End Sub
        ''' <summary>
        ''' Stores a series from the dialog as a new one. A False result from WriteNewRegular
        ''' becomes an exception with a save-error message. On success, CheckAndWriteRegular runs
        ''' for the current user. The Finally block reloads the content in both cases.
        ''' </summary>
        Private Sub SaveNewRegularBooking(ByVal sender As Object, ByVal e As EventArgs)
            Try
                Dim lEditRegularBooking As EditRegularBooking = DirectCast(sender, EditRegularBooking)
                If Not IUContainer.Resolve(Of Controller.RegularBooking).WriteNewRegular(lEditRegularBooking.EditEintrag) Then
                    Throw New Exception(lng.GetValue("ManageCurrent", "SaveError", "Leider ist beim Speichern ein Fehler aufgetreten."))
                Else
                    IUContainer.Resolve(Of Controller.RegularBooking).CheckAndWriteRegular(ProgramInfo.CurrentUser)
                End If
            Catch ex As Exception
                MsgBox(ex.Message)
                Application.GlobalExceptionHandler(ex)
            Finally
                IUContainer.Resolve(Of ContentReader).ReadAll()
            End Try
        End Sub

        ''' <summary>
        ''' Reopens a fresh NewBooking dialog after each close, so several bookings can be entered
        ''' in a row. Only an Abort or Close result ends the loop. Each dialog is disposed by the
        ''' Using block before the next one is created.
        ''' </summary>
        Private Sub NewBooking()
            Dim lAbbort As Boolean = False
            Dim lWindowController As WindowController = IUContainer.Resolve(Of WindowController)()
            While lAbbort = False
                Using lNewBooking As NewBooking = IUContainer.Resolve(Of NewBooking)(New ParameterOverride("Name", lng.GetValue("MonatseintragAnlegen", "Title", "Einnahme oder Ausgabe anlegen")))
                    lWindowController.ShowDialog(lNewBooking)
                    lAbbort = If(lNewBooking.GetDialogResult = WindowResults.Abort OrElse lNewBooking.GetDialogResult = WindowResults.Close, True, False)
                End Using
            End While
        End Sub

        ''' <summary>
        ''' Parameterless overload for the ribbon command. CanEdit has already ensured a selection
        ''' exists.
        ''' </summary>
        Private Sub EditBooking()
            EditBooking(SelectedBooking, "Edit", lng.GetValue("EditBooking", "TitleEdit", "Einnahme oder Ausgabe bearbeiten"))
        End Sub

        ''' <summary>
        ''' Carryover rows are refused. A series booking (RegularBookingID above 0) goes to
        ''' DeleteRegular with no prompt here. Any other booking is deleted by ID after a Yes to a
        ''' confirmation that shows its Purpose in place of #Placeholder#, and then the content is
        ''' reloaded.
        ''' </summary>
        Private Sub DeleteBooking()
            If SelectedBooking.IsCarryOver Then
                MsgBox(lng.GetValue("Bookings", "CarryoverNotEditable", "Der Übertrag des Vormonats kann nicht geändert werden."), MsgBoxStyle.Exclamation)
                Return
            End If
            If SelectedBooking.RegularBookingID > 0 Then
                IUContainer.Resolve(Of Controller.RegularBooking).DeleteRegular(SelectedBooking)
            Else
                Dim lMsg As String = ReplaceString(lng.GetValue("Bookings", "DeleteMessage", "Möchten Sie den Eintrag ""#Placeholder#"" wirklich löschen?"), "#Placeholder#", SelectedBooking.Purpose)
                If MsgBox(lMsg, MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                    IUContainer.Resolve(Of Controller.Database.Content.Bookings).Delete(DatabaseInfo.Connection, "ID=" & SelectedBooking.ID.ToString)
                    IUContainer.Resolve(Of Controller.ContentReader).ReadAll()
                End If
            End If
        End Sub

        ''' <summary>
        ''' A copy of a series booking opens the series dialog filled with the stored series. Its
        ''' save handler is SaveNewRegularBooking, so saving creates a second series rather than
        ''' changing the first. A single booking opens one NewBooking dialog prefilled from the
        ''' selected row; unlike NewBooking, it does not reopen.
        ''' </summary>
        Private Sub CopyBooking()
            Dim lWindowController As WindowController = IUContainer.Resolve(Of WindowController)()
            If SelectedBooking.IsCarryOver Then
                MsgBox(lng.GetValue("Bookings", "CarryoverNotEditable", "Der Übertrag des Vormonats kann nicht geändert werden."), MsgBoxStyle.Exclamation)
                Return
            End If
            If SelectedBooking.RegularBookingID > 0 Then
                Dim lNewBooking As EditRegularBooking = IUContainer.Resolve(Of EditRegularBooking)(New ParameterOverride("Name", lng.GetValue("ManageCurrent", "NewCurrent", "Neue wiederkehrende Einnahme oder Ausgabe anlegen")))
                With lNewBooking
                    Dim lDatabase As Regular = IUContainer.Resolve(Of Regular)
                    .Booking = lDatabase.GetSingleContent(DatabaseInfo.Connection, ProgramInfo.CurrentUser, SelectedBooking.RegularBookingID)
                    AddHandler .CloseViewWithSave, AddressOf SaveNewRegularBooking
                End With
                lWindowController.ShowDialog(lNewBooking)
            Else
                Using lNewBooking As NewBooking = IUContainer.Resolve(Of NewBooking)(New ParameterOverride("Name", lng.GetValue("MonatseintragAnlegen", "Title", "Einnahme oder Ausgabe anlegen")))
                    lNewBooking.InitializeBooking(New Booking(SelectedBooking))
                    lWindowController.ShowDialog(lNewBooking)
                End Using
            End If
        End Sub

        ''' <summary>
        ''' Printing covers the current month and does not use the list's filter.
        ''' </summary>
        Private Sub PrintBookings()
            IUContainer.Resolve(Of Classes.Services.Print).PrintCurrentMonth()
        End Sub

        ''' <summary>
        ''' Collects the IDs of checked items, descending into children. Every level starts its list
        ''' with 0, so 0 always matches. For example, checked category 3 with checked child 7 and
        ''' unchecked 4 gives {0,3,0,7}. The repeated 0 does no harm because callers only use
        ''' Contains. A missing or empty collection gives {0}.
        ''' </summary>
        Private Function GetSelectedIds(Optional ByVal ParentNode As ObservableCollection(Of TreeItem) = Nothing) As List(Of Integer)
            Try
                Dim tSelectedIds As New List(Of Integer)
                tSelectedIds.Add(0)
                If IsNothing(ParentNode) OrElse ParentNode.Count <= 0 Then Return tSelectedIds
                For Each lChildNode As TreeItem In ParentNode
                    ' The two-argument If treats an IsChecked of Nothing as checked, so partially
                    ' checked parents still count.
                    If If(lChildNode.IsChecked, True) Then
                        tSelectedIds.Add(CInt(lChildNode.Tag))
                    End If
                    If lChildNode.Children.Count > 0 Then
                        tSelectedIds.AddRange(GetSelectedIds(lChildNode.Children))
                    End If
                Next
                Return tSelectedIds
            Catch ex As Exception
                MsgBox(lng.GetValue("Bookings", "GetSelectedIdsError", "Beim Ermitteln der markierten Kategorien ist ein Fehler aufgetreten."), MsgBoxStyle.Exclamation)
                ' The user is told, and the error is rethrown wrapped, so the caller's operation
                ' stops as well.
                Throw New Exception("Function[GetSelectedIds]", ex)
            End Try
        End Function

#End Region

#Region "Executed when a new Month is Requested"
        Private Delegate Sub RepositoryUpdatedRaise()
        Private Delegate Sub PropertyChangedRaise(sender As Object, e As PropertyChangedEventArgs)
        ''' <summary>
        ''' Rebuilds both trees after the repository changes while keeping the user's choices: the
        ''' current check marks plus the IDs that have no tree item yet become ToSelect. Example: 3
        ''' and 5 checked, 4 unchecked, new category 9 arriving leads to 3, 5 and 9 checked and 4
        ''' still unchecked. If called off the UI thread, it calls itself again through the
        ''' dispatcher and waits for it.
        ''' </summary>
        Private Sub RepositoryWasUpdated() Handles _ProgramInfos.RepositoryUpdated
            If Application.Current.Dispatcher.Thread.Equals(Thread.CurrentThread) Then
                Dim lListOfIDs = GetSelectedIds(TrvCategories)
                lListOfIDs.AddRange(GetNewCategoryIDs(ProgramInfo.Categories.ToList))
                CreateTrvCategories(False, lListOfIDs)
                lListOfIDs = GetSelectedIds(TrvBankAccounts)
                lListOfIDs.AddRange(GetNewBankAccountsIDs(ProgramInfo.BankAccounts))
                CreateTrvBankAccounts(False, lListOfIDs)
                ' The filter is set again because the tree items were replaced, and then the list
                ' is refilled from the new month data.
                ChangeCollectionView(Nothing, System.EventArgs.Empty)
                ShowBookings()
            Else
                Dim lNewInvoke As New RepositoryUpdatedRaise(AddressOf RepositoryWasUpdated)
                Application.Current.Dispatcher.Invoke(lNewInvoke)
            End If
        End Sub
        ''' <summary>
        ''' Compares names in lower case so any casing of SelectedBankAccount matches. The existing
        ''' carryover row is updated in place through GetCarryOver instead of being replaced.
        ''' </summary>
        Private Sub ProgramInfo_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles _ProgramInfos.PropertyChanged
            Select Case LCase(e.PropertyName)
                Case LCase("SelectedBankAccount")
                    'Account changed, recalculate the carryover
                    ShownBookings.ForEach(Sub(lBooking) If lBooking.IsCarryOver Then GetCarryOver(lBooking))
                Case Else
            End Select
        End Sub

        ''' <summary>
        ''' Returns IDs of categories and direct subcategories that have no tree item yet. An error
        ''' is logged, and whatever was collected before it is returned.
        ''' </summary>
        Private Function GetNewCategoryIDs(ByVal Categories As List(Of Category)) As List(Of Integer)
            Dim tNewCategories As New List(Of Integer)
            Try
                Dim tExistingCategories As New List(Of Integer)
                TreeNodesToIDList(TrvCategories, tExistingCategories)
                For Each lCategory In Categories
                    If Not tExistingCategories.Contains(lCategory.ID) Then tNewCategories.Add(lCategory.ID)
                    For Each lSubCategory In lCategory.Children
                        If Not tExistingCategories.Contains(lSubCategory.ID) Then tNewCategories.Add(lSubCategory.ID)
                    Next
                Next
            Catch ex As Exception
                Application.GlobalExceptionHandler(CreateNewException("Ermitteln der neu hinzugefügten Kategorien", ex))
            End Try
            Return tNewCategories
        End Function

        ''' <summary>
        ''' Accounts are compared against the IDs in the account tree. IsBalance accounts are never
        ''' in that tree, so they are reported as new each time, although CreateTrvBankAccounts
        ''' skips them again.
        ''' </summary>
        Private Function GetNewBankAccountsIDs(ByVal BankAccounts As List(Of BankAccount)) As List(Of Integer)
            Dim lNewBankAccounts As New List(Of Integer)
            Try
                Dim tExistingBankAccounts As New List(Of Integer)
                TreeNodesToIDList(TrvBankAccounts, tExistingBankAccounts)
                For Each lBankAccount In BankAccounts
                    If Not tExistingBankAccounts.Contains(lBankAccount.ID) Then lNewBankAccounts.Add(lBankAccount.ID)
                Next
            Catch ex As Exception
                Application.GlobalExceptionHandler(CreateNewException("Ermitteln der neu hinzugefügten Konten", ex))
            End Try
            Return lNewBankAccounts
        End Function

        ''' <summary>
        ''' Appends every numeric tag in the tree, at any depth, to IDList. Items with a missing or
        ''' non-numeric tag are skipped, and "-1" counts as numeric.
        ''' </summary>
        Private Sub TreeNodesToIDList(ByVal TreeItems As ObservableCollection(Of TreeItem), ByRef IDList As List(Of Integer))
            For Each lTreeItem As TreeItem In TreeItems
                If Not IsNothing(lTreeItem.Tag) AndAlso IsNumeric(lTreeItem.Tag) Then IDList.Add(CInt(lTreeItem.Tag))
                If Not IsNothing(lTreeItem.Children) AndAlso lTreeItem.Children.Count > 0 Then TreeNodesToIDList(lTreeItem.Children, IDList)
            Next
        End Sub

#End Region

#Region "Show Bookings"
        ''' <summary>
        ''' Fills ShownBookings, locked on that collection so it does not interleave with
        ''' ChangeCollectionView. Without a search, the month's bookings in checked categories are
        ''' copied and the carryover row is put first. With a search, the list is filled later by
        ''' the search callback.
        ''' </summary>
        Private Sub ShowBookings()
            SyncLock ShownBookings
                'If nothing is searched, show each booking of a selected category and the carryover
                If _InSearch = False Then
                    'Search in all bookings and only display of matching in list
                    ShownBookings.Clear()
                    Dim tSelectedCategories As List(Of Integer) = GetSelectedIds(TrvCategories)
                    ProgramInfo.MonthBookings.ForEach(Sub(lBooking As Booking)
                                                          If tSelectedCategories.Contains(lBooking.CategoryID) Then ShownBookings.Add(lBooking)
                                                      End Sub)

                    ' The carryover row is inserted after filtering, so it does not depend on the
                    ' category check marks here.
                    ShownBookings.Insert(0, GetCarryOver())
                    Return
                End If
                If _InSearch = True Then
                    ' The search uses the checked categories, the current keyword, only the
                    ' current user's entries, and IgnoreFormUntil set to True.
                    Dim lSearchOption As New CustomTypes.SearchOptions() With {.ConsiderCategories = GetSelectedIds(TrvCategories), .IncludeAllAllowedUser = False, .Keyword = _SearchText, .IgnoreFormUntil = True}
                    Dim tListOfSearchedProperties As New List(Of String)(3)
                    ' Only visible columns are searched. For example, if the Notice column is
                    ' hidden, text in notices does not match. "KindTranslated" is the column
                    ' property that switches IncludeKind.
                    For Each lColumn In ProgramSetting.ShowColumns.Values
                        If lColumn.Show = True Then
                            tListOfSearchedProperties.Add(lColumn.BookingProperty)
                        End If
                    Next

                    With lSearchOption
                        .IncludeAmount = tListOfSearchedProperties.Contains("Amount")
                        .IncludeCategory = tListOfSearchedProperties.Contains("Category")
                        .IncludeDate = tListOfSearchedProperties.Contains("Date")
                        .IncludeKind = tListOfSearchedProperties.Contains("KindTranslated")
                        .IncludeNotice = tListOfSearchedProperties.Contains("Notice")
                        .IncludePurpose = tListOfSearchedProperties.Contains("Purpose")
                    End With

                    ' The previous controller's handler is removed first, so an older search that
                    ' finishes late cannot overwrite the list.
                    If Not IsNothing(_SearchController) Then RemoveHandler _SearchController.SearchCompleted, AddressOf SearchController_SearchCompleted
                    _SearchController = IUContainer.Resolve(Of Search)
                    AddHandler _SearchController.SearchCompleted, AddressOf SearchController_SearchCompleted
                    _SearchController.RunSearch(lSearchOption)
                End If
            End SyncLock

        End Sub

        ''' <summary>
        ''' The event argument carries the result List(Of Booking), which replaces the list
        ''' contents. No carryover row is added in search mode.
        ''' </summary>
        Private Sub SearchController_SearchCompleted(ByVal sender As Object, e As EventArgs)
            ShownBookings.Clear()
            CType(e.EventArgument, List(Of Booking)).ForEach(Sub(lBooking As Booking) ShownBookings.Add(lBooking))
        End Sub

        ''' <summary>
        ''' Builds the carryover row, or refreshes the given one in place. A negative
        ''' CarryOverPrvMonth makes it "Ausgabe" with the expenditure color; zero or positive makes
        ''' it "Einnahmen". For example, -150 gives Kind "Ausgabe" and Amount -150. ID -1 and
        ''' IsCarryOver mark the row that CanEdit and the edit paths refuse.
        ''' </summary>
        Private Function GetCarryOver(Optional ByVal Booking As Booking = Nothing) As Booking
            If IsNothing(Booking) Then Booking = New Booking
            With Booking
                .Kind = If(ProgramInfo.CarryOverPrvMonth < 0, "Ausgabe", "Einnahmen")
                If .Kind = "Ausgabe" Then
                    .Color = ProgramSetting.ExpenditureColor
                    .KindTranslated = lng.GetValue("Global", "ExpenditureItem", "Ausgabe")
                Else
                    .Color = ProgramSetting.RevenueColor
                    .KindTranslated = lng.GetValue("Global", "RevenueItem", "Einnahme")
                End If
                .Amount = ProgramInfo.CarryOverPrvMonth
                .ID = -1
                .IsCarryOver = True
                .UserID = ProgramInfo.CurrentUser.ID
                ' Dated on day 1 of the month and year selected in ProgramInfo.
                .Date = New Date(CInt(ProgramInfo.SelectedYear), CInt(ProgramInfo.SelectedMonth), 1)
                .Purpose = lng.GetValue("Global", "Carryover", "Übertrag Vormonat")
            End With
            Return Booking
        End Function

        ''' <summary>
        ''' Sets a filter on the default view of ShownBookings, the view that controls bound to that
        ''' collection share. The checked ID lists are read once here, so the predicate uses that
        ''' state until the next check change calls this method again.
        ''' </summary>
        Private Sub ChangeCollectionView(ByVal sender As Object, ByVal e As System.EventArgs)
            SyncLock ShownBookings
                ' An empty account tree gives an empty list, and then the filter hides every
                ' booking.
                Dim lShowBankAccounts As List(Of Integer) = If(TrvBankAccounts.Count > 0, GetSelectedIds(TrvBankAccounts), New List(Of Integer))
                Dim lShowCategories As List(Of Integer) = GetSelectedIds(TrvCategories)
                Dim tView As ICollectionView = CollectionViewSource.GetDefaultView(ShownBookings)
                tView.Filter = Function(lItem)
                                   Dim tBooking As Booking = TryCast(lItem, Booking)
                                   Dim tShowCurrentBooking As Boolean = True
                                   If IsNothing(tBooking) Then Return False
                                   ' A booking whose account is not checked stays visible only if
                                   ' its account ID belongs to no known account and "without
                                   ' account" (-1) is checked. For example, a booking on a deleted
                                   ' account 8 shows while -1 is checked.
                                   If Not lShowBankAccounts.Contains(tBooking.BankAccountID) Then
                                       If Not IsNothing(ProgramInfo.BankAccounts.Find(Function(lBankAccount) lBankAccount.ID = tBooking.BankAccountID)) _
                                       OrElse Not lShowBankAccounts.Contains(-1) Then
                                           tShowCurrentBooking = False
                                       End If
                                   End If
                                   ' Category filtering applies on top of the account rule.
                                   ' Category 0 always passes, because GetSelectedIds always
                                   ' includes 0.
                                   If Not lShowCategories.Contains(tBooking.CategoryID) Then tShowCurrentBooking = False
                                   Return tShowCurrentBooking
                               End Function
            End SyncLock
        End Sub

#End Region

#Region "Overrides Methods"
        ''' <summary>
        ''' Resets the view on every switch to it: leaves search mode, clears the selection, and
        ''' rebuilds both trees fully checked. Then it sets the filter again and refills the list.
        ''' _SearchText is kept, but with _InSearch False it is not used.
        ''' </summary>
        Public Overrides Sub isSwitchToView()
            _InSearch = False
            SelectedBooking = Nothing
            CreateTrvCategories(True)
            CreateTrvBankAccounts(True)
            SelectAllCategories = True
            ChangeCollectionView(Nothing, System.EventArgs.Empty)
            ShowBookings()
        End Sub
#End Region
    End Class
End Namespace
