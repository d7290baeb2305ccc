' Manages a credential store shown as a tree of categories and records. Load either sets up the
' account table with a new master password or asks for the existing one, then fills CategoryList
' and calls CreateTreeview. Clicks and context-menu handlers use SelectedID, the bound text
' properties and the CanSave/CanCancel and lock flags as a shared editing state. GetItemFromDB
' fills that state from one record and decrypts its text fields. CmdSave encrypts the same fields
' with the master password and writes them back. ResetSelectedItem returns everything to a locked,
' nothing-selected state, and CreateTreeview calls it after every rebuild, so a rebuild always
' ends with no record selected.
Option Strict On
Option Explicit On

Imports System.Collections.ObjectModel
Imports System.Runtime.InteropServices
Imports Microsoft.Practices.Unity
Imports Contracts.Database.Content
Imports Table = Contracts.Database.ITable.Table, ContextMenuItem = Finanzmanager.PrivateTypes.Class.ContextMenuItem
Imports Finanzmanager.Datenbank
Imports Finanzmanager.Datenbank.Content
Imports Finanzmanager.Datenbank.Tabellen
Imports Finanzmanager.PrivateTypes.[Class]
Imports Finanzmanager.PrivateTypes.[Enum]
Imports Finanzmanager.Special
Imports Finanzmanager.Special.Comparer
Imports Finanzmanager.ViewModel.Base
Imports Finanzmanager.ViewModel.Collections
Imports Finanzmanager.ViewModel.Control
Imports Contracts

Namespace Finanzmanager.ViewModel.Window
    ''' <summary>
    ''' The tree, the detail fields and the context menus all bind to this view model; Load must
    ''' return True before the tree holds anything or records can be decrypted.
    ''' </summary>
    Public Class AccountManager : Inherits Base.ViewModelBase

#Region "PublicClassmembers"
#Region "Variables"
        ''' <summary>
        ''' Die Liste mit ContextMenüeinträgen für die Stammdaten.
        ''' </summary>
        Private _ContextMenuRootNode As New ObservableCollection(Of ContextMenuItem)

        ''' <summary>
        ''' Die Liste mit ContextMenüeinträgen für Kategorien
        ''' </summary>
        Private _ContextMenuCategory As New ObservableCollection(Of ContextMenuItem)

        ''' <summary>
        ''' Die Liste mit ContextMenüeinträgen für einzelne Einträge
        ''' </summary>
        Private _ContextMenuRecord As New ObservableCollection(Of ContextMenuItem)

        ''' <summary>
        ''' Gibt an, ob die Textboxen gesperrt oder zur Bearbeitung freigegeben sind.
        ''' </summary>
        Private _TextBoxReadOnly As Boolean = True

        ''' <summary>
        ''' Gibt an, ob die Combobox gesperrt oder zur Bearbeitung freigegeben ist.
        ''' </summary>
        Private _ComboBoxIsEnabled As Boolean = False

        ''' <summary>
        ''' Die Bezeichnung.
        ''' </summary>
        Private _Bezeichnung As String = String.Empty

        ''' <summary>
        ''' Die Kategorie
        ''' </summary>
        Private _Kategorie As String = String.Empty

        ''' <summary>
        ''' Die Icon-Nummer.
        ''' </summary>
        Private _Icon As Integer = 0

        ''' <summary>
        ''' Der Benutzer / Loginname.
        ''' </summary>
        Private _Benutzer As String = String.Empty

        ''' <summary>
        ''' Das Passwort
        ''' </summary>
        Private _Passwort As String = String.Empty

        ''' <summary>
        ''' Die Notiz.
        ''' </summary>
        Private _Notiz As String = String.Empty

        ''' <summary>
        ''' Die E-Mail Adresse
        ''' </summary>
        Private _EMail As String = String.Empty

        ''' <summary>
        ''' Die Webseite
        ''' </summary>
        Private _Webseite As String = String.Empty
#End Region

#Region "Constructor"
        ''' <summary>
        ''' Erstellt einen neuen Account-Manager.
        ''' </summary>
        ''' <param name="Container">Der UnityContainer.</param>
        ''' <param name="Name">Der Name des Controls.</param>
        Public Sub New(Container As Microsoft.Practices.Unity.IUnityContainer, Name As String)
            MyBase.New(Container, Name)
            ' CreateIconList must have run before any tree is built, because CreateTreeview reads
            ' the icon list by index for the root node, the folders and every record. The
            ' constructor does not touch the database, so a new instance shows an empty tree until
            ' Load is called.
            CreateCommands()
            CreateIconList()
            CreateContextMenues()
        End Sub
#End Region

#Region "Properties"
        ''' <summary>
        ''' Die Bezeichnung.
        ''' </summary>
        Public Property Bezeichnung As String
            Get
                Return _Bezeichnung
            End Get
            Set(value As String)
                _Bezeichnung = value
                ' Each setter raises PropertyChanged with a literal name, so renaming a property
                ' also means changing this string, or bindings stop refreshing.
                OnPropertyChanged("Bezeichnung")
            End Set
        End Property

        ''' <summary>
        ''' Die Kategorie
        ''' </summary>
        Public Property Kategorie As String
            Get
                Return _Kategorie
            End Get
            Set(value As String)
                _Kategorie = value
                OnPropertyChanged("Kategorie")
            End Set
        End Property

        ''' <summary>
        ''' Die Icon-Nummer.
        ''' </summary>
        Public Property Icon As Integer
            Get
                Return _Icon
            End Get
            Set(value As Integer)
                _Icon = value
                ' Icon is used as a position in ComboBoxIconList; a stored value outside 0 to 56
                ' makes the lookup in CreateTreeview throw, and that rebuild is then reported as
                ' failed.
                OnPropertyChanged("Icon")
            End Set
        End Property

        ''' <summary>
        ''' Der Benutzer / Loginname.
        ''' </summary>
        Public Property Benutzer As String
            Get
                Return _Benutzer
            End Get
            Set(value As String)
                _Benutzer = value
                OnPropertyChanged("Benutzer")
            End Set
        End Property

        ''' <summary>
        ''' Das Passwort
        ''' </summary>
        Public Property Passwort As String
            Get
                Return _Passwort
            End Get
            Set(value As String)
                ' Passwort, like the other detail fields, is held in clear while displayed; only
                ' CmdSave encrypts it and only GetItemFromDB decrypts it, using MasterPasswort in
                ' both directions.
                _Passwort = value
                OnPropertyChanged("Passwort")
            End Set
        End Property

        ''' <summary>
        ''' Die Notiz.
        ''' </summary>
        Public Property Notiz As String
            Get
                Return _Notiz
            End Get
            Set(value As String)
                _Notiz = value
                OnPropertyChanged("Notiz")
            End Set
        End Property

        ''' <summary>
        ''' Die E-Mail Adresse
        ''' </summary>
        Public Property EMail As String
            Get
                Return _EMail
            End Get
            Set(value As String)
                _EMail = value
                OnPropertyChanged("EMail")
            End Set
        End Property

        ''' <summary>
        ''' Die Webseite
        ''' </summary>
        Public Property Webseite As String
            Get
                Return _Webseite
            End Get
            Set(value As String)
                _Webseite = value
                OnPropertyChanged("Webseite")
            End Set
        End Property

        ''' <summary>
        ''' Liste zum Füllen des Account-Trees
        ''' </summary>
        Public Property AccountList As New ObservableCollection(Of TreeItem)

        ''' <summary>
        ''' Eine Liste mit den verschiedenen Kategorien
        ''' </summary>
        Public Property CategoryList As New ObservableCollection(Of String)

        ''' <summary>
        ''' Eine Liste mit Icons für die Combobox
        ''' </summary>
        Public Property ComboBoxIconList As New ObservableCollection(Of ComboBoxIcon)

        ''' <summary>
        ''' Gibt an, ob die Textboxen gesperrt oder zur Bearbeitung freigegeben sind.
        ''' </summary>
        Public Property TextBoxReadOnly As Boolean
            Get
                Return _TextBoxReadOnly
            End Get
            Set(value As Boolean)
                ' TextBoxReadOnly and ComboBoxIsEnabled are always switched as a pair: editing
                ' sets False and True, while ResetSelectedItem sets True and False.
                _TextBoxReadOnly = value
                OnPropertyChanged("TextBoxReadOnly")
            End Set
        End Property

        ''' <summary>
        ''' Gibt an, ob die Combobox gesperrt oder zur Bearbeitung freigegeben ist.
        ''' </summary>
        Public Property ComboBoxIsEnabled As Boolean
            Get
                Return _ComboBoxIsEnabled
            End Get
            Set(value As Boolean)
                _ComboBoxIsEnabled = value
                OnPropertyChanged("ComboBoxIsEnabled")
            End Set
        End Property

        ''' <summary>
        ''' Eine Liste mit ContextMenüeinträgen für Kategorie oder Einträge
        ''' </summary>
        Public Property ActiveContextMenu As New ObservableCollection(Of ContextMenuItem)
#End Region

#Region "Functions"
        ''' <summary>
        ''' Erstellt eine Liste mit Icons für die COmbobox und erzeugt eine ComboBoxIconList
        ''' </summary>
        Private Sub CreateIconList()
            ' Clearing first lets the list be rebuilt without duplicates; it then holds 57 entries
            ' with Ids 0 through 56.
            ComboBoxIconList.Clear()

            ' This is a relative WPF pack URI into the Finanzmanager assembly's resources, so each
            ' file name below must match a resource compiled into that assembly.
            Dim Filepath As String = "/Finanzmanager;component/Resources/Icons/AccountManager/ComboBox/"

            With ComboBoxIconList
                ' Id must equal the position in the list, because CreateTreeview looks
                ' icons up by index. The numbers are also saved with each entry, so inserting or
                ' reordering here changes the icon of stored records.
                .Add(New ComboBoxIcon With {.Id = 0, .Icon = Filepath & "application-wave.png"})
                .Add(New ComboBoxIcon With {.Id = 1, .Icon = Filepath & "applicaton-home.png"})
                .Add(New ComboBoxIcon With {.Id = 2, .Icon = Filepath & "applicaton-network.png"})
                .Add(New ComboBoxIcon With {.Id = 3, .Icon = Filepath & "balloon.png"})
                .Add(New ComboBoxIcon With {.Id = 4, .Icon = Filepath & "balloon-facebook.png"})
                .Add(New ComboBoxIcon With {.Id = 5, .Icon = Filepath & "balloon-twitter.png"})
                .Add(New ComboBoxIcon With {.Id = 6, .Icon = Filepath & "bank.png"})
                .Add(New ComboBoxIcon With {.Id = 7, .Icon = Filepath & "block.png"})
                .Add(New ComboBoxIcon With {.Id = 8, .Icon = Filepath & "book.png"})
                .Add(New ComboBoxIcon With {.Id = 9, .Icon = Filepath & "book-open.png"})
                .Add(New ComboBoxIcon With {.Id = 10, .Icon = Filepath & "book-open-bookmark.png"})
                .Add(New ComboBoxIcon With {.Id = 11, .Icon = Filepath & "book-question.png"})
                .Add(New ComboBoxIcon With {.Id = 12, .Icon = Filepath & "box.png"})
                .Add(New ComboBoxIcon With {.Id = 13, .Icon = Filepath & "briefcase.png"})
                .Add(New ComboBoxIcon With {.Id = 14, .Icon = Filepath & "bug.png"})
                .Add(New ComboBoxIcon With {.Id = 15, .Icon = Filepath & "cake-plain.png"})
                .Add(New ComboBoxIcon With {.Id = 16, .Icon = Filepath & "calendar.png"})
                .Add(New ComboBoxIcon With {.Id = 17, .Icon = Filepath & "card-address.png"})
                .Add(New ComboBoxIcon With {.Id = 18, .Icon = Filepath & "category.png"})
                .Add(New ComboBoxIcon With {.Id = 19, .Icon = Filepath & "chart.png"})
                .Add(New ComboBoxIcon With {.Id = 20, .Icon = Filepath & "clipboard.png"})
                .Add(New ComboBoxIcon With {.Id = 21, .Icon = Filepath & "color.png"})
                .Add(New ComboBoxIcon With {.Id = 22, .Icon = Filepath & "document.png"})
                .Add(New ComboBoxIcon With {.Id = 23, .Icon = Filepath & "color-swatch.png"})
                .Add(New ComboBoxIcon With {.Id = 24, .Icon = Filepath & "cross-shield.png"})
                .Add(New ComboBoxIcon With {.Id = 25, .Icon = Filepath & "currency.png"})
                .Add(New ComboBoxIcon With {.Id = 26, .Icon = Filepath & "currency-euro.png"})
                .Add(New ComboBoxIcon With {.Id = 27, .Icon = Filepath & "cutlery.png"})
                ' CreateTreeview uses the entries at positions 28 and 29 for the root node and for
                ' every category folder, so those two positions are also fixed for the tree
                ' itself, not only for saved records.
                .Add(New ComboBoxIcon With {.Id = 28, .Icon = Filepath & "database.png"})
                .Add(New ComboBoxIcon With {.Id = 29, .Icon = Filepath & "folder.png"})
                .Add(New ComboBoxIcon With {.Id = 30, .Icon = Filepath & "folder-open.png"})
                .Add(New ComboBoxIcon With {.Id = 31, .Icon = Filepath & "document-access.png"})
                .Add(New ComboBoxIcon With {.Id = 32, .Icon = Filepath & "document-excel.png"})
                .Add(New ComboBoxIcon With {.Id = 33, .Icon = Filepath & "document-office-text.png"})
                .Add(New ComboBoxIcon With {.Id = 34, .Icon = Filepath & "document-pdf.png"})
                .Add(New ComboBoxIcon With {.Id = 35, .Icon = Filepath & "document-powerpoint.png"})
                .Add(New ComboBoxIcon With {.Id = 36, .Icon = Filepath & "envelope.png"})
                .Add(New ComboBoxIcon With {.Id = 37, .Icon = Filepath & "feed.png"})
                .Add(New ComboBoxIcon With {.Id = 38, .Icon = Filepath & "film.png"})
                .Add(New ComboBoxIcon With {.Id = 39, .Icon = Filepath & "globe.png"})
                .Add(New ComboBoxIcon With {.Id = 40, .Icon = Filepath & "home.png"})
                .Add(New ComboBoxIcon With {.Id = 41, .Icon = Filepath & "image.png"})
                .Add(New ComboBoxIcon With {.Id = 42, .Icon = Filepath & "information-button.png"})
                .Add(New ComboBoxIcon With {.Id = 43, .Icon = Filepath & "key.png"})
                .Add(New ComboBoxIcon With {.Id = 44, .Icon = Filepath & "license-key.png"})
                .Add(New ComboBoxIcon With {.Id = 45, .Icon = Filepath & "lifebuoy.png"})
                .Add(New ComboBoxIcon With {.Id = 46, .Icon = Filepath & "mail.png"})
                .Add(New ComboBoxIcon With {.Id = 47, .Icon = Filepath & "monitor-window-3d.png"})
                .Add(New ComboBoxIcon With {.Id = 48, .Icon = Filepath & "music-beam.png"})
                .Add(New ComboBoxIcon With {.Id = 49, .Icon = Filepath & "paper-clip.png"})
                .Add(New ComboBoxIcon With {.Id = 50, .Icon = Filepath & "present.png"})
                .Add(New ComboBoxIcon With {.Id = 51, .Icon = Filepath & "puzzle.png"})
                .Add(New ComboBoxIcon With {.Id = 52, .Icon = Filepath & "server-network.png"})
                .Add(New ComboBoxIcon With {.Id = 53, .Icon = Filepath & "store-label.png"})
                .Add(New ComboBoxIcon With {.Id = 54, .Icon = Filepath & "task-select-first.png"})
                .Add(New ComboBoxIcon With {.Id = 55, .Icon = Filepath & "user.png"})
                .Add(New ComboBoxIcon With {.Id = 56, .Icon = Filepath & "wrench-screwdriver.png"})
            End With

            'Sicherstellen, dass das Binding aktualisiert wird, das Binding funktioniert nicht mit "NotifyPropertyChanged" bei einer ObservableCollection
            OnPropertyChanged("ComboBoxIconList")
        End Sub

        ''' <summary>
        ''' Erstellt alle benötigten Commands (<see cref="Commands"><c>Commands</c> PropertyAdapter.</see>).
        ''' </summary>
        Private Sub CreateCommands()
            'alle Commands löschen
            _Commands.Clear()
            ' Clearing both collections first lets the Add calls below run again on a second
            ' invocation without clashing with existing keys.
            _AttachedCommands.Clear()

            ' One handler serves all three buttons. CommandFired tells them apart only by the
            ' parameter it receives, so the view must pass the key string, such as "CmdSave", as
            ' the command parameter.
            Dim TmpFunc As New Action(Of Object)(AddressOf CommandFired)
            Dim CmdClose As New Command("CmdClose", lng.GetValue("Global", "CmdClose", "Beenden"), New RelayCommand(TmpFunc, Nothing))
            ' The CanExecute lambdas read CanSave and CanCancel each time they are queried, so
            ' setting those private properties is enough to enable or disable the Save and Cancel
            ' buttons.
            Dim CmdSave As New Command("CmdSave", lng.GetValue("Global", "CmdSave", "Speichern"), New RelayCommand(TmpFunc, Function() CanSave))
            Dim CmdCancel As New Command("CmdCancel", lng.GetValue("Global", "CmdCancel", "Abbrechen"), New RelayCommand(TmpFunc, Function() CanCancel))

            _Commands.Add("CmdClose", CmdClose)
            _Commands.Add("CmdSave", CmdSave)
            _Commands.Add("CmdCancel", CmdCancel)

            'Attached Commands
            _AttachedCommands.Add("MouseRightDown", New AttachedCommandBehavior.SimpleCommand With {.ExecuteDelegate = AddressOf TreeViewMouseRightClicked, .CanExecuteDelegate = Function() (Not IsNothing(AccountList))})
            _AttachedCommands.Add("MouseLeftUp", New AttachedCommandBehavior.SimpleCommand With {.ExecuteDelegate = AddressOf TreeViewMouseLeftUp, .CanExecuteDelegate = Function() (Not IsNothing(AccountList))})
        End Sub

        ''' <summary>
        ''' Verarbeitet die Befehle.
        ''' </summary>
        ''' <param name="CommandTag">Tag des Befehls.</param>
        Private Sub CommandFired(CommandTag As Object)
            ' A missing parameter is ignored; a tag that matches no Case also falls through
            ' without any effect.
            If IsNothing(CommandTag) Then Return

            Select Case CStr(CommandTag)
                Case "CmdClose"
                    ' This only sets the close flag; nothing is saved, so values still being
                    ' edited are dropped.
                    CloseView = True

                Case "CmdCancel"
                    ' Cancel does not reload the previous record. It clears every field, sets
                    ' SelectedID to 0 and locks the controls, so after a cancel nothing is
                    ' selected.
                    ResetSelectedItem()

                Case "CmdSave"
                    Try
                        ' Only the name and the category are required; the other five fields may
                        ' be empty and are encrypted as they are.
                        If String.IsNullOrWhiteSpace(Bezeichnung) OrElse String.IsNullOrWhiteSpace(Kategorie) Then
                            MsgBox(lng.GetValue("AccountManager", "NotFilledRequieredFields", "Es wurde entweder keine Kategorie ausgewählt oder das Feld ''Bezeichnung'' ist leer!"), MsgBoxStyle.Exclamation)
                            Return
                        End If

                        ' The keys are the column names the Account class expects. GetItemFromDB
                        ' reads the same keys back, so the web address is stored under "Website"
                        ' even though the property is Webseite; both places must change together.
                        Dim h As New Hashtable
                        With h
                            ' The five text fields are encrypted with MasterPasswort as the key,
                            ' so a record can only be read back after Load has recovered that same
                            ' value.
                            .Add("Benutzer", IUContainer.Resolve(Of Global.Contracts.AES.IAES).ConvertStringToAES(Benutzer, MasterPasswort))
                            .Add("EMail", IUContainer.Resolve(Of Global.Contracts.AES.IAES).ConvertStringToAES(EMail, MasterPasswort))
                            .Add("Website", IUContainer.Resolve(Of Global.Contracts.AES.IAES).ConvertStringToAES(Webseite, MasterPasswort))
                            .Add("Notiz", IUContainer.Resolve(Of Global.Contracts.AES.IAES).ConvertStringToAES(Notiz, MasterPasswort))
                            .Add("Passwort", IUContainer.Resolve(Of Global.Contracts.AES.IAES).ConvertStringToAES(Passwort, MasterPasswort))
                            ' The name, the category and the icon number are stored in clear; the
                            ' tree, the category list and the rename and delete of a category all
                            ' work directly with these names.
                            .Add("ChildNode", Bezeichnung)
                            .Add("ParentNode", Kategorie)
                            .Add("Icon", Icon)
                        End With

                        ' SelectedID tells an update from an insert. Right-clicking record ID 7
                        ' loads it and sets SelectedID to 7, so saving calls UpdateItem(…, 7). A
                        ' new entry starts from a reset state with 0, so InsertInto is used.
                        If SelectedID > 0 Then
                            IUContainer.Resolve(Of Datenbank.Content.Account).UpdateItem(Datenbank.Connection, h, SelectedID)
                        Else
                            IUContainer.Resolve(Of Datenbank.Content.Account).InsertInto(Datenbank.Connection, h)
                        End If

                        ' The tree is rebuilt so that a new or renamed entry appears.
                        ' CreateTreeview also clears every detail field and the selection.
                        CreateTreeview()
                        If SelectedID > 0 Then GetItemFromDB(New TreeItem(String.Empty) With {.Tag = CStr(SelectedID), .IsCategory = False, .IsRootNode = False}) Else ResetSelectedItem()
                    Catch ex As Exception
                        ' The catch leaves the bound fields unchanged, so after a failed save the
                        ' entered values are still on screen and the user can press Save again.
                        MsgBox(lng.GetValue("Global", "SaveValuesError", "Leider ist beim Speichern ein Fehler aufgetreten."), MsgBoxStyle.Exclamation)
                        Application.GlobalExceptionHandler(Funktionen.Allgemeines.CreateNewException("Class [ViewModelAccountManager] Function[CommandFired - CmdSave]", ex))
                    End Try

            End Select
        End Sub

        ''' <summary>
        ''' Erstellt Liste mit ContextMenüeinträgen für die Kategorien und Einträge
        ''' </summary>
        Private Sub CreateContextMenues()
            ' Relative pack URI for the icons of the context menu entries.
            Dim Filepath As String = "/Finanzmanager;component/Resources/Icons/AccountManager/ContextMenu/"

            ' Fresh collections are created on each call. TreeViewMouseRightClicked later assigns
            ' one of these three instances, by reference, to ActiveContextMenu.
            _ContextMenuCategory = New ObservableCollection(Of ContextMenuItem)
            _ContextMenuRecord = New ObservableCollection(Of ContextMenuItem)
            _ContextMenuRootNode = New ObservableCollection(Of ContextMenuItem)

            ' The root node's menu only offers creating a category. The Tag strings identify the
            ' entries and are separate from the language keys used for the headers.
            _ContextMenuRootNode.Add(New ContextMenuItem(New RelayCommand(AddressOf ContextMenuCategoryCreate, Nothing)) With {.Header = lng.GetValue("AccountManager", "ContextMnuNewCat", "Kategorie anlegen"), .Tag = "ContextMnuNewCat"})

            ' Each RelayCommand receives the clicked TreeItem as its parameter. Every handler
            ' casts it with TryCast and returns silently on anything else, so the menu must pass
            ' the tree item it belongs to.
            _ContextMenuRecord.Add(New ContextMenuItem(New RelayCommand(AddressOf ContextMenuItemEdit, Nothing)) With {.Header = lng.GetValue("AccountManager", "ContextMnuEditItem", "Eintrag bearbeiten"), .IconPath = Filepath & "card--pencil.png", .Tag = "ContextMnuEditItem"})
            _ContextMenuRecord.Add(New ContextMenuItem(New RelayCommand(AddressOf ContextMenuItemDelete, Nothing)) With {.Header = lng.GetValue("AccountManager", "ContextMnuDeleteItem", "Eintrag löschen"), .IconPath = Filepath & "card--minus.png", .Tag = "ContextMnuDeleteItem"})

            _ContextMenuCategory.Add(New ContextMenuItem(New RelayCommand(AddressOf ContextMenuItemCreate, Nothing)) With {.Header = lng.GetValue("AccountManager", "ContextMnuNewItem", "Neuer Eintrag"), .IconPath = Filepath & "card--plus.png", .Tag = "ContextMnuNewItem"})
            _ContextMenuCategory.Add(New ContextMenuItem(New RelayCommand(AddressOf ContextMenuCategoryDelete, Nothing)) With {.Header = lng.GetValue("AccountManager", "ContextMnuCatDelete", "Kategorie löschen"), .Tag = "ContextMnuCatDelete"})
            _ContextMenuCategory.Add(New ContextMenuItem(New RelayCommand(AddressOf ContextMenuCategoryRename, Nothing)) With {.Header = lng.GetValue("AccountManager", "ContextMnuCatRename", "Kategorie umbenennen"), .Tag = "ContextMnuCatRename"})
        End Sub

        ''' <summary>
        ''' Erstellt eine neue Kategorie
        ''' </summary>
        ''' <param name="sender">Die Treeview-Item Klasse als Quelle</param>
        Private Sub ContextMenuCategoryCreate(sender As Object)
            ' The same guard appears in every context handler: a missing parameter or one that is
            ' not a TreeItem ends the handler without any action.
            If IsNothing(sender) Then Return
            Dim grdSender As TreeItem = TryCast(sender, TreeItem)
            If IsNothing(grdSender) Then Return

            ' Only the detail fields are cleared here. SelectedID and the lock flags stay as they
            ' were, and the earlier right-click on the node has already reset them.
            ResetControlProperties()

            ' The ParameterOverride supplies the constructor parameter called "Name" when Unity
            ' resolves the dialog; here that parameter receives the localized window title.
            Dim NewElement As BezeichnerEingabe = IUContainer.Resolve(Of BezeichnerEingabe)(New Microsoft.Practices.Unity.ParameterOverride("Name", lng.GetValue("AccountManager", "CreateNewTitle", "Neuen Eintrag anlegen")))
            With NewElement
                .Meldung = lng.GetValue("AccountManager", "CreateNewCategory", "Bitte geben Sie den Namen der neuen Kategorie ein. " & vbCrLf & "Achtung: Die neue Kategorie wird vorerst nur temporär angelegt und erst in die Datenbank übernommen, wenn für sie ein Eintrag angelegt wurde.")
            End With

            ' The dialog result and the input are read immediately afterwards, so ShowDialog has
            ' to return only after the dialog has closed.
            IUContainer.Resolve(Of WindowController).ShowDialog(NewElement, Nothing)

            'Wenn Eingabe OK, dann Kategorie nur der Liste hinzufügen
            If NewElement.GetDialogResult = WindowResults.Ok Then
                'Absichern, dass Kategorie noch nicht vorhanden ist
                If CategoryList.Contains(NewElement.Eingabe, New StringListIgnoreCase) Then
                    ' The duplicate check uses StringListIgnoreCase, so entering "bank" is
                    ' rejected when "Bank" already exists.
                    MsgBox(lng.GetValue("AccountManager", "CategoryExists", "Diese Kategorie gibt es bereits."), MsgBoxStyle.Information)
                Else
                    'Kategorie hinzufügen
                    CategoryList.Add(NewElement.Eingabe)
                    ' The new category exists only in CategoryList at this point. Rename, delete
                    ' and Load all replace the list with what GetParentNodes returns, so the
                    ' category survives those calls only if the database then reports it.
                    OnPropertyChanged("CategoryList")
                    ' The tree is rebuilt so that the new, still empty folder shows up under the
                    ' root.
                    CreateTreeview()
                End If
            End If
        End Sub

        ''' <summary>
        ''' Benennt die ausgewählte Kategorie um
        ''' </summary>
        ''' <param name="sender">Die Treeview-Item Klasse als Quelle</param>
        Private Sub ContextMenuCategoryRename(sender As Object)
            If IsNothing(sender) Then Return
            Dim grdSender As TreeItem = TryCast(sender, TreeItem)
            If IsNothing(grdSender) Then Return

            Dim Rename As BezeichnerEingabe = IUContainer.Resolve(Of BezeichnerEingabe)(New Microsoft.Practices.Unity.ParameterOverride("Name", lng.GetValue("AccountManager", "RenameCategoryTitle", "Kategorie umbenennen")))

            With Rename
                .Meldung = lng.GetValue("AccountManager", "RenameCategory", "Bitte geben Sie die neue Bezeichnung ein.")
            End With

            IUContainer.Resolve(Of WindowController).ShowDialog(Rename, Nothing)

            If Rename.GetDialogResult = WindowResults.Ok Then
                ' The rename uses the clicked folder's name as the old value. Even when it fails,
                ' the list and the tree are reloaded below, so the view matches the database.
                If Not IUContainer.Resolve(Of Datenbank.Content.Account).UpdateCategory(Datenbank.Connection, grdSender.Name, Rename.Eingabe) Then
                    MsgBox(lng.GetValue("AccountManager", "RenameCategoryError", "Leider ist ein Fehler bei der Umstellung aufgetreten."), MsgBoxStyle.Exclamation)
                End If

                ' GetParentNodes returns a new collection, so the notification is needed for
                ' bindings to pick up the new instance. Any categories that existed only in memory
                ' are dropped here.
                CategoryList = IUContainer.Resolve(Of Datenbank.Content.Account).GetParentNodes(Datenbank.Connection)
                OnPropertyChanged("CategoryList")
                CreateTreeview()
            End If
        End Sub

        ''' <summary>
        ''' Löscht ausgewählte Kategorie
        ''' </summary>
        ''' <param name="sender">Die Treeview-Item Klasse als Quelle</param>
        Private Sub ContextMenuCategoryDelete(sender As Object)
            If IsNothing(sender) Then Return
            Dim grdSender As TreeItem = TryCast(sender, TreeItem)
            If IsNothing(grdSender) Then Return

            Dim Newchar As String = lng.GetValue("AccountManager", "DeleteCategory", "Wollen Sie die Kategorie ""#Placeholder#"" wirklich löschen? Alle zugeordneten Einträge werden ebenfalls gelöscht!")
            ' The translated text carries the marker #Placeholder#, which is replaced by the
            ' category name before asking for confirmation.
            Newchar = Funktionen.Allgemeines.ReplaceString(Newchar, "#Placeholder#", grdSender.Name)
            If MsgBox(Newchar, MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                ' The category is deleted by name. The category list and the tree are then read
                ' again from the database instead of being edited in memory.
                IUContainer.Resolve(Of Datenbank.Content.Account).DeleteCategory(Datenbank.Connection, grdSender.Name)

                CategoryList = IUContainer.Resolve(Of Datenbank.Content.Account).GetParentNodes(Datenbank.Connection)
                OnPropertyChanged("CategoryList")
                CreateTreeview()
            End If

            Return
        End Sub

        ''' <summary>
        ''' Legt in der ausgewählten Kategorie einen neuen Eintrag an
        ''' </summary>
        ''' <param name="sender">Die Treeview-Item Klasse als Quelle</param>
        Private Sub ContextMenuItemCreate(sender As Object)
            If IsNothing(sender) Then Return
            Dim grdSender As TreeItem = TryCast(sender, TreeItem)
            If IsNothing(grdSender) Then Return

            ' Right-clicking a category already ran ResetSelectedItem, so SelectedID is 0 here and
            ' the later save inserts a new record instead of updating one.
            ResetControlProperties()

            Dim NewItem As BezeichnerEingabe = IUContainer.Resolve(Of BezeichnerEingabe)(New Microsoft.Practices.Unity.ParameterOverride("Name", lng.GetValue("AccountManager", "CreateNewTitle", "Neuen Eintrag anlegen")))
            With NewItem
                .Meldung = lng.GetValue("AccountManager", "CreateNewMessage", "Bitte geben Sie einen Namen ein. Dieser wird anschließend unter der gewählten Kategorie angezeigt.")
            End With

            IUContainer.Resolve(Of WindowController).ShowDialog(NewItem, Nothing)

            'Wenn Eingabe OK, Eintrag nur der Liste hinzufügen und nicht sofort in Datenbank übergeben
            If NewItem.GetDialogResult = WindowResults.Ok Then
                Bezeichnung = NewItem.Eingabe
                ' The clicked folder's name becomes Kategorie, which CmdSave writes as ParentNode;
                ' the name typed in the dialog becomes the record's ChildNode.
                Kategorie = grdSender.Name

                'Controls aktivieren
                CanCancel = True
                ' Unlocking the editor here is what enables the Save and Cancel commands; Cancel
                ' discards the new entry through ResetSelectedItem.
                CanSave = True
                ComboBoxIsEnabled = True
                TextBoxReadOnly = False
            End If
        End Sub

        ''' <summary>
        ''' Aktiviert die Eingabefelder zur Eingabe
        ''' </summary>
        ''' <param name="sender">Die Treeview-Item Klasse als Quelle</param>
        Private Sub ContextMenuItemEdit(sender As Object)
            If IsNothing(sender) Then Return
            Dim grdSender As TreeItem = TryCast(sender, TreeItem)
            If IsNothing(grdSender) Then Return

            ' Edit only unlocks the controls. Its fields and SelectedID were already filled by the
            ' right-click that opened this menu, so saving afterwards updates that record.
            ComboBoxIsEnabled = True
            TextBoxReadOnly = False

            CanSave = True
            CanCancel = True

            Return
        End Sub

        ''' <summary>
        ''' Löscht das ausgewählte Element endgültig
        ''' </summary>
        ''' <param name="sender">Die Treeview-Item Klasse als Quelle</param>
        Private Sub ContextMenuItemDelete(sender As Object)
            If IsNothing(sender) Then Return
            Dim grdSender As TreeItem = TryCast(sender, TreeItem)
            If IsNothing(grdSender) Then Return

            Dim Newchar As String = lng.GetValue("AccountManager", "DeleteItem", "Möchten Sie den Eintrag ""#Placeholder#"" wirklich löschen?")
            Newchar = Funktionen.Allgemeines.ReplaceString(Newchar, "#Placeholder#", grdSender.Name)
            If MsgBox(Newchar, MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                ' Tag holds the record ID as a string, set in CreateTreeview; CInt turns it back
                ' into the key used for the delete.
                IUContainer.Resolve(Of Datenbank.Content.Account).DeleteItem(Datenbank.Connection, CInt(grdSender.Tag))

                ' The categories are read again because the deletion may change which categories
                ' the database reports; the tree is then rebuilt from that list.
                CategoryList = IUContainer.Resolve(Of Datenbank.Content.Account).GetParentNodes(Datenbank.Connection)
                OnPropertyChanged("CategoryList")
                CreateTreeview()
            End If

            Return
        End Sub

        ''' <summary>
        ''' Erstellt den Treeview, welcher die Accounts anzeigt
        ''' </summary>
        ''' <returns>Gibt an, ob der Vorgang erfolgreich war.</returns>
        Private Function CreateTreeview() As Boolean
            Try
                ' ExpandedItems is refilled on every rebuild with the names of the folders open in
                ' the old tree, so that they stay open in the new one.
                ExpandedItems = New Generic.List(Of String)

                'Durchlaufen, falls eine OberCollection vorhanden ist
                If Not IsNothing(AccountList) AndAlso AccountList.Count <> 0 Then
                    'Durchlaufen, falls Kategorien vorhanden sind
                    If AccountList(0).Children.Count <> 0 Then
                        ' Only the root's direct children, the category folders, are checked;
                        ' whether a record node is expanded is not kept.
                        AccountList(0).Children.ForEach(AddressOf IsExpanded)
                    End If
                End If


                ' The new tree always has exactly one root, expanded, with the icon at position
                ' 28; every category is added below it.
                Dim TvList As New ObservableCollection(Of TreeItem) From {New TreeItem(lng.GetValue("Global", "DatabaseRootNode", "Datenbank")) With {.IsRootNode = True, .IsExpanded = True, .Icon = ComboBoxIconList(28).Icon} _
                                                                                  }

                'Kategorien hinzufügen
                For Each Category As String In CategoryList
                    ' Folders are matched by name, ignoring case. A renamed category is therefore
                    ' not in ExpandedItems and comes back collapsed.
                    Dim Expand As Boolean = ExpandedItems.Contains(Category, New StringListIgnoreCase)
                    TvList(0).Children.Add(New TreeItem(Category) With {.IsCategory = True, .Icon = ComboBoxIconList(29).Icon, .IsExpanded = Expand})
                Next

                ' All records of all listed categories are fetched in a single call and then
                ' sorted into their folders below.
                Dim Table As List(Of Hashtable) = IUContainer.Resolve(Of Datenbank.Content.Account).GetRecords(Datenbank.Connection, CategoryList.ToList)

                'Einträge hinzufügen
                For Each Record As Hashtable In Table
                    ' Folders were added in the order of CategoryList, so a category's position in
                    ' the list is also its child index. With {"Bank","Mail"}, a record in "Mail"
                    ' gives 1 and goes into the second folder. A name not in the list gives -1,
                    ' the indexer throws and the catch reports the error.
                    Dim CategoryNr As Integer = CategoryList.IndexOf(CStr(Record("Kategorie")))
                    ' The record's icon number selects the picture from ComboBoxIconList. The
                    ' database ID is kept in Tag as a string for the later load and delete.
                    TvList(0).Children(CategoryNr).Children.Add(New TreeItem(CStr(Record("ChildNode"))) With {.IsCategory = False, .Icon = ComboBoxIconList(CInt(Record("Icon"))).Icon, .Tag = CStr(Record("ID"))})
                Next

                TvList(0).Initialize(TvList(0))


                ' The whole collection is replaced and then announced, so the bound tree view
                ' rebinds to the new instance.
                AccountList = TvList
                OnPropertyChanged("AccountList")

                ' Every successful rebuild ends by clearing the detail fields and locking the
                ' editor; a caller that wants a record shown afterwards must load it again.
                ResetSelectedItem()
                Return True
            Catch ex As Exception
                ' On failure AccountList is left unchanged, so the previous tree stays on screen,
                ' and False is returned to the caller.
                MsgBox(lng.GetValue("AccountManager", "CreateTreeViewError", "Beim Erstellen des TreeViews ist ein Fehler aufgetreten.") & vbCrLf & ex.Message, MsgBoxStyle.OkOnly)
                Application.GlobalExceptionHandler(Funktionen.Allgemeines.CreateNewException("Class [AccountManager] Function[CreateTreeview]", ex))
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Verarbeitet Rechtsklicks in den Treeview und erstellt ein passendes Contextmenü
        ''' </summary>
        ''' <param name="ClickedItem">Das geklickte Treeviewitem als Quelle.</param>
        Private Sub TreeViewMouseRightClicked(ClickedItem As Object)
            If IsNothing(ClickedItem) Then Return
            Dim grdSender As TreeItem = TryCast(ClickedItem, TreeItem)
            If IsNothing(ClickedItem) Then Return

            ' The menu depends on the kind of node. The root and category nodes also clear the
            ' detail fields, so the editor never shows a record while one of their menus is open.
            If grdSender.IsRootNode Then
                ActiveContextMenu = _ContextMenuRootNode
                OnPropertyChanged("ActiveContextMenu")

                ResetSelectedItem()
                Return
            ElseIf grdSender.IsCategory Then
                ActiveContextMenu = _ContextMenuCategory
                'sicherstellen, dass das Binding aktualisiert wird, das Binding funktioniert nicht mit "NotifyPropertyChanged" bei einer ObservableCollection
                OnPropertyChanged("ActiveContextMenu")

                ResetSelectedItem()
                Return
            Else
                'Account-Daten anzeigen.
                GetItemFromDB(grdSender)

                ' The record was loaded just before this menu was assigned, so its Edit and Delete
                ' entries act on the record now shown in the fields.
                ActiveContextMenu = _ContextMenuRecord
                'sicherstellen, dass das Binding aktualisiert wird, das Binding funktioniert nicht mit "NotifyPropertyChanged" bei einer ObservableCollection
                OnPropertyChanged("ActiveContextMenu")
            End If
        End Sub

        ''' <summary>
        ''' Verarbeitet Linksklicks in den Treeview
        ''' </summary>
        ''' <param name="ClickedItem">Das geklickte Treeviewitem als Quelle.</param>
        Private Sub TreeViewMouseLeftUp(ClickedItem As Object)
            If IsNothing(ClickedItem) Then Return
            Dim grdSender As TreeItem = TryCast(ClickedItem, TreeItem)
            If IsNothing(ClickedItem) Then Return

            ' A left click always resets first, so any edit in progress is dropped without saving,
            ' even when the user clicks the record that is already shown.
            If Not grdSender.IsCategory AndAlso Not grdSender.IsRootNode Then
                ResetSelectedItem()
                GetItemFromDB(grdSender)
            Else
                ResetSelectedItem()
            End If
        End Sub

        ''' <summary>
        ''' Prüft ob ein Eintrag expanded ist, und fügt diesen zur Liste hinzu.
        ''' </summary>
        ''' <param name="Item">Einrag, welcher überprüft werden soll.</param>
        Private Sub IsExpanded(Item As TreeItem)
            ' Only the display name is stored; CreateTreeview compares folders by this name.
            If Item.IsExpanded Then ExpandedItems.Add(Item.Name)
        End Sub

        ''' <summary>
        ''' Holt einen Eintrag aus der Datenbank
        ''' </summary>
        ''' <param name="SelItem">Das TreeItem (Account-Manager), welches aus der Datenbank geladen werden soll.</param>
        ''' <returns>Gibt an, ob der Vorgang erfolgreich war</returns>
        Private Function GetItemFromDB(SelItem As TreeItem) As Boolean
            Try
                ' The ID is taken from the node's Tag. If no record is found, the thrown exception
                ' goes to the catch below, which shows the message and returns False.
                Dim Record As Hashtable = IUContainer.Resolve(Of Datenbank.Content.Account).GetRecord(Datenbank.Connection, CInt(SelItem.Tag))
                If IsNothing(Record) Then Throw New Exception(lng.GetValue("AccountManager", "GetRecordError", "Eintrag konnte nicht aus der Datenbank gelesen werden."))

                Dim tmpAES As Global.Contracts.AES.IAES = IUContainer.Resolve(Of Global.Contracts.AES.IAES)
                With Record
                    ' Every key is required; a missing key stops the load with an exception.
                    ' Properties assigned before that key keep the values they just received.
                    If .ContainsKey("ID") Then SelectedID = CInt(.Item("ID")) Else Throw New Exception("Key [ID] not found!")
                    If .ContainsKey("ChildNode") Then Bezeichnung = CStr(.Item("ChildNode")) Else Throw New Exception("Key [ChildNode] not found!")
                    If .ContainsKey("Icon") Then Icon = CInt(.Item("Icon")) Else Throw New Exception("Key [Icon] not found!")
                    If .ContainsKey("Kategorie") Then Kategorie = CStr(.Item("Kategorie")) Else Throw New Exception("Key [Kategorie] not found!")

                    ' These five fields are decrypted with MasterPasswort, the reverse of the
                    ' encryption in CmdSave, and under the same key names.
                    If .ContainsKey("Benutzer") Then Benutzer = tmpAES.ConvertAESToString(CStr(.Item("Benutzer")), MasterPasswort) Else Throw New Exception("Key [Benutzer] not found!")
                    If .ContainsKey("EMail") Then EMail = tmpAES.ConvertAESToString(CStr(.Item("EMail")), MasterPasswort) Else Throw New Exception("Key [EMail] not found!")
                    If .ContainsKey("Website") Then Webseite = tmpAES.ConvertAESToString(CStr(.Item("Website")), MasterPasswort) Else Throw New Exception("Key [Website] not found!")
                    If .ContainsKey("Notiz") Then Notiz = tmpAES.ConvertAESToString(CStr(.Item("Notiz")), MasterPasswort) Else Throw New Exception("Key [Notiz] not found!")
                    If .ContainsKey("Passwort") Then Passwort = tmpAES.ConvertAESToString(CStr(.Item("Passwort")), MasterPasswort) Else Throw New Exception("Key [Passwort] not found!")
                End With

                Return True
            Catch ex As Exception
                MsgBox(lng.GetValue("AccountManager", "ReadingRecordError", "Beim Lesen der Informationen ist ein Fehler aufgetreten.") & vbCrLf & ex.Message, MsgBoxStyle.Exclamation)
                Application.GlobalExceptionHandler(Funktionen.Allgemeines.CreateNewException("Class [AccountManager] Function [GetItemFromDB]", ex))
                Return False
            End Try
        End Function


        ''' <summary>
        ''' Setzt aktuell angezeigten Credentials zurück
        ''' </summary>
        Private Sub ResetSelectedItem()
            ' A SelectedID of 0 tells CmdSave to insert; it also disables the Save and Cancel
            ' commands through CanSave and CanCancel.
            SelectedID = 0
            Icon = 0
            Bezeichnung = ""
            Kategorie = ""
            Benutzer = ""
            EMail = ""
            Webseite = ""
            Notiz = ""
            Passwort = ""

            'Controls deaktivieren
            CanCancel = False
            CanSave = False
            ComboBoxIsEnabled = False
            TextBoxReadOnly = True
        End Sub

        ''' <summary>
        ''' Setzt die ControlProperties zurück
        ''' </summary>
        Private Sub ResetControlProperties()
            ' Unlike ResetSelectedItem, this leaves SelectedID, CanSave, CanCancel and the lock
            ' flags untouched and only clears the displayed values.
            Icon = 0
            Bezeichnung = ""
            Kategorie = ""
            Benutzer = ""
            EMail = ""
            Webseite = ""
            Notiz = ""
            Passwort = ""
        End Sub


        ''' <summary>
        ''' Lädt diese ViewModel
        ''' </summary>
        ''' <returns>Gibt an, ob der Vorgang erfolgreich war (Erstellund der Datenbank sowie DB-Schema abgeschlossen).</returns>
        Public Function Load() As Boolean
            Try
                With IUContainer.Resolve(Of TabellenVerwalten)
                    ' Whether the account table exists decides between first-time setup and asking
                    ' for the existing master password.
                    If Not .TableExists(New Table With {.Name = "AccountTable"}) Then
                        Dim Rst As PasswortEingabe = IUContainer.Resolve(Of PasswortEingabe)(New Microsoft.Practices.Unity.ParameterOverride("Name", lng.GetValue("AccountManager", "SetMasterPasswordTitle", "Masterpasswort festlegen")))
                        With Rst
                            .Meldung = lng.GetValue("AccountManager", "SetMasterPassword", "Eine neue Datenbank wurde erstellt. Bitte legen Sie das Masterpasswortan." & vbCrLf & "Dieses Passwort wird immer beim Öffnen abgefragt." & vbCrLf & "Sollte es verloren gehen, sind alle Daten für immer verloren!")
                            .LblPWContent = lng.GetValue("Global", "LblPWContent", "Passwort:")
                            .LblPWReplyContent = lng.GetValue("Global", "LblPWReplyContent", "Passwort wiederholen:")
                            .SonderzeichenVerbieten = True
                            .ErrorMSGPasswortNotMatch = lng.GetValue("Global", "PWNotMatch", "Passwörter stimmen nicht überein.")
                        End With

                        IUContainer.Resolve(Of WindowController).ShowDialog(Rst, Nothing)
                        ' This dialog confirms with Apply, not Ok; any other result, such as
                        ' closing the dialog, makes Load return False.
                        If Rst.GetDialogResult = WindowResults.Apply Then
                            ' An empty master password is refused, and Load fails without creating
                            ' the table.
                            If String.IsNullOrEmpty(Rst.Passwort) Then
                                MsgBox(lng.GetValue("AccountManager", "NoMasterPWSet", "Es wurde kein Passwort eingegeben! Dies ist nicht zulässig."), vbExclamation)
                                Return False
                            End If

                            ' If creating the table fails, Load stops here and nothing has been
                            ' written to it.
                            If Not .CreateTable("AccountTable", Nothing) Then Return False

                            Dim NewUserAdd As New Hashtable
                            NewUserAdd.Add("Benutzer", "Default")
                            ' The master password is stored encrypted with itself as the key. On a
                            ' later start, decrypting this value with the typed password gives
                            ' back the password only when the typed one is the same.
                            NewUserAdd.Add("Passwort", IUContainer.Resolve(Of Global.Contracts.AES.IAES).ConvertStringToAES(Rst.Passwort, Rst.Passwort))

                            If Not IUContainer.Resolve(Of Datenbank.Content.Account).InsertInto(Datenbank.Connection, NewUserAdd) Then
                                ' If the first row cannot be inserted, the new table is dropped,
                                ' so the next Load treats the database as new again.
                                IUContainer.Resolve(Of TabellenVerwalten).Drop(Datenbank.Connection, "AccountTable")
                                Return False
                            End If
                        Else
                            Return False
                        End If
                    Else
                        Try 'Prüfen, ob Masterpasswort existiert
                            ' The decryption further down treats MasterPasswort as the stored
                            ' encrypted value, so this call is expected to fill it before the
                            ' password dialog opens.
                            If Not IUContainer.Resolve(Of Datenbank.Content.Account).GetMasterPW(Datenbank.Connection, MasterPasswort) Then Throw New Exception("Error reading master password!")
                            Dim NewRst As PasswortEingabe = IUContainer.Resolve(Of PasswortEingabe)(New Microsoft.Practices.Unity.ParameterOverride("Name", lng.GetValue("AccountManager", "EnterMasterPWTitle", "Masterpasswort eingeben")))
                            With NewRst
                                .LblPWContent = lng.GetValue("Global", "LblPWContent", "Passwort:")
                                ' Only one password box is needed to enter an existing password,
                                ' so the repeat box is hidden.
                                .PasswortBox2Visible = System.Windows.Visibility.Hidden
                                .Meldung = lng.GetValue("AccountManager", "EnterMasterPW", "Bitte geben Sie das Masterpasswort ein.")
                            End With

                            IUContainer.Resolve(Of WindowController).ShowDialog(NewRst, Nothing)
                            If NewRst.GetDialogResult = WindowResults.Apply Then
                                ' The stored value is decrypted with the typed password; an empty
                                ' result is taken as a wrong password and Load fails.
                                MasterPasswort = IUContainer.Resolve(Of Global.Contracts.AES.IAES).ConvertAESToString(MasterPasswort, NewRst.Passwort)
                                If String.IsNullOrEmpty(MasterPasswort) Then
                                    MsgBox(lng.GetValue("Global", "TypedPwFalse", "Das eingegebene Passwort war nicht korrekt."), vbExclamation)
                                    Return False
                                End If
                            Else
                                Return False
                            End If
                        Catch ex As Exception
                            MsgBox(lng.GetValue("AccountManager", "ReadMasterPWError", "Beim Auslesen des Masterpasswortes ist ein Fehler aufgetreten."), vbExclamation)
                            Application.GlobalExceptionHandler(ex)
                            Return False
                        End Try
                    End If
                End With

                ' The categories are read and the tree is built only once the master password is
                ' settled, and Load reports failure if the tree cannot be built.
                CategoryList = IUContainer.Resolve(Of Datenbank.Content.Account).GetParentNodes(Datenbank.Connection)
                If Not CreateTreeview() Then Return False

                Return True
            Catch ex As Exception
                ' Errors not handled by the inner catches end up here: the raw message is shown,
                ' the exception is logged and Load returns False.
                MsgBox(ex.Message)
                Application.GlobalExceptionHandler(Funktionen.Allgemeines.CreateNewException("Class [AccountManager] Function[Load]", ex))
                Return False
            End Try
        End Function
#End Region
#End Region

#Region "PrivateClassmembers"
#Region "Properties"
        ''' <summary>
        ''' Eine Liste mit Pfaden der Items mit Expand = True
        ''' </summary>
        Private Property ExpandedItems As List(Of String)

        ''' <summary>
        ''' Gibt das Masterpasswort an.
        ''' </summary>
        Private Property MasterPasswort As String = String.Empty

        ''' <summary>
        ''' Gibt die ID des selektierten Items zurück
        ''' </summary>
        Private Property SelectedID As Integer = 0

        ''' <summary>
        ''' Gibt an, ob das Speichern erlaubt ist.
        ''' </summary>
        Private Property CanSave As Boolean

        ''' <summary>
        ''' Gibt an, ob das Abbrechen des Vorganges erlaubt ist.
        ''' </summary>
        Private Property CanCancel As Boolean
#End Region
#End Region

    End Class
End Namespace
