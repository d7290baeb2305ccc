' Lets the user pick a saved template record from ProgrammInfos.Vorlagen. A single click stores
' the item as the selection, fills in its translated type text and enables the Use button. A
' double click does the same translation and uses the item at once. Using a template, by double
' click or by CmdUse, raises VorlageVerwendet with the record and then disposes this view model.
' Both list commands can execute only while at least one template exists.
Imports Finanzmanager.PrivateTypes.Class
Imports System.Collections.ObjectModel
Imports Microsoft.Practices.Unity

Namespace Finanzmanager.ViewModel.Usercontrols

    Public Class NewRecordTemplate : Inherits Base.ViewModelBase

#Region "Delegates"

        Public Delegate Sub VorlageVerwendetEventHandler(ByVal Vorlage As Record)
#End Region
#Region "Events"


        Public Event VorlageVerwendet As VorlageVerwendetEventHandler
#End Region
#Region "Properties"


        ''' <summary>
        ''' Returns the shared template collection itself, so the list shows changes made to
        ''' ProgrammInfos.Vorlagen.
        ''' </summary>
        Public ReadOnly Property Vorlagen As ObservableCollection(Of Record)
            Get
                Return ProgrammInfos.Vorlagen
            End Get
        End Property

        ''' <summary>
        ''' Written only by the handlers below, which raise the change notification themselves
        ''' because the property has no setter.
        ''' </summary>
        Private _CmdUseIsEnabled As Boolean
        Public ReadOnly Property CmdUseIsEnabled As Boolean
            Get
                Return _CmdUseIsEnabled
            End Get
        End Property


        Private _ListViewSelectedItem As Record
        Private Property ListViewSelectedItem As Record
            Get
                Return _ListViewSelectedItem
            End Get
            Set(value As Record)
                _ListViewSelectedItem = value
            End Set
        End Property

#End Region
#Region "Konstruktor"


        Public Sub New(ByVal Container As IUnityContainer, ByVal Name As String)
            MyBase.New(Container, Name)
            CreateCommands()
        End Sub


#End Region
#Region "RelayCommand"


        Private Sub CreateCommands()

            _Commands.Clear()
            AttachedCommands.Clear()
            AttachedCommands.Add("ListviewDoubleClick", New AttachedCommandBehavior.SimpleCommand() With {.ExecuteDelegate = AddressOf ListViewItemDoubleClicked, .CanExecuteDelegate = Function() Me.Vorlagen.Count > 0})
            AttachedCommands.Add("ListviewClick", New AttachedCommandBehavior.SimpleCommand() With {.ExecuteDelegate = AddressOf ListViewItemClicked, .CanExecuteDelegate = Function() Me.Vorlagen.Count > 0})
            Dim Action As Action(Of Object) = AddressOf CommandFired
            _Commands.Add("CmdUse", New Command("CmdUse", lng.GetValue("NewRecordTemplate", "CmdUse", "Verwenden"), New Special.RelayCommand(Action, Nothing)))
        End Sub

        Private Sub CommandFired(ByVal CommandTag As Object)
            ' A tag of Nothing enables the Use button only while a template is selected.
            If IsNothing(CommandTag) Then
                _CmdUseIsEnabled = Not IsNothing(ListViewSelectedItem)
                OnPropertyChanged("CmdUseIsEnabled")
                Exit Sub
            End If

            Dim CMD As String = CommandTag.ToString
            Select Case CMD
                Case "CmdUse"
                    ' Passes the item last stored by a single click, whose ArtÜbersetzt was
                    ' already filled in there.
                    RaiseEvent VorlageVerwendet(ListViewSelectedItem)
                    ' Runs after every handler has returned, because RaiseEvent calls them
                    ' synchronously.
                    Me.Dispose()
            End Select
        End Sub

        Private Sub ListViewItemDoubleClicked(ByVal sender As Object)
            ' A Nothing sender disables Use instead of raising the event.
            If IsNothing(sender) Then
                _CmdUseIsEnabled = False
                OnPropertyChanged("CmdUseIsEnabled")
                Exit Sub
            End If

            Dim RecordItem As Record = CType(sender, Record)
            ' Only "Ausgabe" maps to the expenditure text. Any other Art, such as "Einnahmen" from
            ' NewRecord, gets the revenue text.
            If RecordItem.Art = "Ausgabe" Then
                RecordItem.ArtÜbersetzt = lng.GetValue("Global", "ExpenditureItem", "Ausgabe")
            Else
                RecordItem.ArtÜbersetzt = lng.GetValue("Global", "RevenueItem", "Einnahme")
            End If

            RaiseEvent VorlageVerwendet(RecordItem)
            Me.Dispose()

        End Sub

        Private Sub ListViewItemClicked(ByVal sender As Object)
            If IsNothing(sender) Then
                _CmdUseIsEnabled = False
                OnPropertyChanged("CmdUseIsEnabled")
                Exit Sub
            End If

            Dim RecordItem As Record = CType(sender, Record)
            If RecordItem.Art = "Ausgabe" Then
                RecordItem.ArtÜbersetzt = lng.GetValue("Global", "ExpenditureItem", "Ausgabe")
            Else
                RecordItem.ArtÜbersetzt = lng.GetValue("Global", "RevenueItem", "Einnahme")
            End If
            ' Kept for CmdUse, which raises the event with this item.
            ListViewSelectedItem = RecordItem
            _CmdUseIsEnabled = True
            OnPropertyChanged("CmdUseIsEnabled")
        End Sub

#End Region
    End Class

End Namespace
