' Holds two notifying state objects that a WPF front end can bind to: ProgrammInfos for runtime
' data such as the selected month and year, the active user, records, categories and their
' aggregated totals, and Settings for preferences such as colours, language and backup
' configuration. Both classes raise PropertyChanged through a protected OnPropertyChanged that
' takes the property name as a string literal. ProgrammInfos also subscribes, once in its
' constructor, to the CollectionChanged events of its observable collections. It turns additions
' and removals into PropertyChanged for the owning property. Category totals sit in two
' Boolean-keyed dictionaries and are read back only as filtered, freshly built copies.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Media
Imports System.IO
Imports Contracts

Namespace Finanzmanager.PrivateTypes.[Class]

    ''' <summary>
    ''' Central runtime state shared by the views; most setters notify bindings, and collection
    ''' contents are watched so that item changes also surface as PropertyChanged.
    ''' </summary>
    Public Class ProgrammInfos
        Implements INotifyPropertyChanged

        ''' <summary>
        ''' Names are passed as literals and must match the property name exactly, including
        ''' spelling such as AusgwählterMonat, or bound controls will not refresh.
        ''' </summary>
        Protected Sub OnPropertyChanged(ByVal Prop As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Prop))
        End Sub

        Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        ''' <summary>
        ''' MonthChanged and YearChanged carry no arguments, so handlers must read the new value
        ''' back from the property; they fire on every assignment, even when the value is unchanged.
        ''' </summary>
        Public Event MonthChanged()
        Public Event YearChanged()
        ''' <summary>
        ''' Raised only through FireTotalKategorienValuesChanged; changes to the total collections
        ''' themselves raise PropertyChanged instead.
        ''' </summary>
        Public Event TotalValuesKategorienChanged()

        Private _ReadProgress As Integer = 0
        ''' <summary>
        ''' Starts at 0, which the AusgwählterMonat getter turns into 1 on first read.
        ''' </summary>
        Private _AusgewählterMonat As Byte
        Private _AusgewähltesJahr As String
        Private _JahreInDatenbank As List(Of String) = New List(Of String)
        Private _ReportMargin As Thickness
        Private _ReportTitle As String = String.Empty
        Private _IsBlockButtonEnabled As Boolean = True
        ''' <summary>
        ''' Placeholder user, so AktiverUser has a value before any real user is assigned.
        ''' </summary>
        Private _AktiverUser As New User() With {.Name = "No User"}
        Private _ListDatabaseUser As New List(Of User)

        Private _GesamtEinAusWerteMonat As New MonthTotal
        ''' <summary>
        ''' Byte-keyed totals; one dictionary covers all users and the other only the active user,
        ''' and both start empty, so lookups by key need a ContainsKey check or a prior fill.
        ''' </summary>
        Private _GesamtEinAusWerteJahrAllUser As New Dictionary(Of Byte, MonthTotal)
        Private _GesamtEinAusWerteJahrActiveUser As New Dictionary(Of Byte, MonthTotal)

        Private _Monatsdatensätze As New ObservableCollection(Of Record)
        Private _GlobaleKategorien As New ObservableCollection(Of Category)
        Private _PrivateKategorien As New ObservableCollection(Of Category)
        Private _PrivateKategorienHistory As New Dictionary(Of Byte, List(Of Category))
        Private _GlobalKategorienHistory As New Dictionary(Of Byte, List(Of Category))

        ''' <summary>
        ''' Key True holds the global totals and False the active user's, as
        ''' WriteTotalKategorienValuesForJahr stores by isGlobal and the read properties map
        ''' AktuellerBenutzer=True to slot False.
        ''' </summary>
        Private _TotalKategorienValuesForJahr As New Dictionary(Of Boolean, ObservableCollection(Of Category))
        Private _TotalKategorienValuesForMonat As New Dictionary(Of Boolean, ObservableCollection(Of Category))

        Private _LaufendeEinnahmen As New ObservableCollection(Of Record)
        Private _LaufendeAusgaben As New ObservableCollection(Of Record)
        Private _Vorlagen As New ObservableCollection(Of Record)

        ''' <summary>
        ''' Defaults to False, and its setter raises no notification.
        ''' </summary>
        Private _IsProgrammStart As Boolean

        ''' <summary>
        ''' Both Boolean slots must be added before the AddHandler calls below, because Item(True)
        ''' and Item(False) throw KeyNotFoundException on a missing key.
        ''' </summary>
        Public Sub New()
            _TotalKategorienValuesForJahr.Add(False, New ObservableCollection(Of Category)())
            _TotalKategorienValuesForJahr.Add(True, New ObservableCollection(Of Category)())
            _TotalKategorienValuesForMonat.Add(False, New ObservableCollection(Of Category)())
            _TotalKategorienValuesForMonat.Add(True, New ObservableCollection(Of Category)())

            ' The handlers attach to the instances present now; a collection later assigned
            ' through a property setter is not watched, so edits to it raise no PropertyChanged
            ' beyond the one from the setter.
            AddHandler GlobaleKategorien.CollectionChanged, AddressOf KategorienListChanged
            AddHandler PrivateKategorien.CollectionChanged, AddressOf KategorienListChanged
            ' WriteTotalKategorienValuesForJahr and WriteTotalKategorienValuesForMonat replace
            ' these slot collections, and the replacements get no handler from this constructor.
            AddHandler _TotalKategorienValuesForJahr.Item(True).CollectionChanged, AddressOf TotalKategorienValuesChanged
            AddHandler _TotalKategorienValuesForJahr.Item(False).CollectionChanged, AddressOf TotalKategorienValuesChanged
            AddHandler _TotalKategorienValuesForMonat.Item(True).CollectionChanged, AddressOf TotalKategorienValuesChanged
            AddHandler _TotalKategorienValuesForMonat.Item(False).CollectionChanged, AddressOf TotalKategorienValuesChanged
            AddHandler Monatsdatensätze.CollectionChanged, AddressOf MonatsdatensätzeChanged
            AddHandler LaufendeAusgaben.CollectionChanged, AddressOf LaufendeAusgabenChanged
            AddHandler LaufendeEinnahmen.CollectionChanged, AddressOf LaufendeEinnahmenChanged
            AddHandler Vorlagen.CollectionChanged, AddressOf VorlagenChanged
        End Sub

        Public Property GesamtEinAusWerteMonat As MonthTotal
            Get
                Return _GesamtEinAusWerteMonat
            End Get
            Set(value As MonthTotal)
                _GesamtEinAusWerteMonat = value
                OnPropertyChanged("GesamtEinAusWerteMonat")
            End Set
        End Property

        Public Property GesamtEinAusWerteJahrActiveUser As Dictionary(Of Byte, MonthTotal)
            Get
                Return _GesamtEinAusWerteJahrActiveUser
            End Get
            Set(value As Dictionary(Of Byte, MonthTotal))
                _GesamtEinAusWerteJahrActiveUser = value
                OnPropertyChanged("GesamtEinAusWerteJahrActiveUser")
            End Set
        End Property

        Public Property GesamtEinAusWerteJahrAllUser As Dictionary(Of Byte, MonthTotal)
            Get
                Return _GesamtEinAusWerteJahrAllUser
            End Get
            Set(value As Dictionary(Of Byte, MonthTotal))
                _GesamtEinAusWerteJahrAllUser = value
                OnPropertyChanged("GesamtEinAusWerteJahrAllUser")
            End Set
        End Property

        Public Property Monatsdatensätze As ObservableCollection(Of Record)
            Get
                Return _Monatsdatensätze
            End Get
            Set(value As ObservableCollection(Of Record))
                _Monatsdatensätze = value
                OnPropertyChanged("Monatsdatensätze")
            End Set
        End Property

        ''' <summary>
        ''' Re-raises the property name on item changes, so bindings re-read a collection whose
        ''' reference has not changed.
        ''' </summary>
        Private Sub MonatsdatensätzeChanged(sender As Object, e As EventArgs)
            OnPropertyChanged("Monatsdatensätze")
        End Sub
        Public Property ReportMargin As Thickness
            Get
                Return _ReportMargin
            End Get
            Set(value As Thickness)
                _ReportMargin = value
                OnPropertyChanged("ReportMargin")
            End Set
        End Property
        Public Property ReportTitle As String
            Get
                Return _ReportTitle
            End Get
            Set(value As String)
                _ReportTitle = value
                OnPropertyChanged("ReportTitle")
            End Set
        End Property
        Public Property AktiverUser As User
            Get
                Return _AktiverUser
            End Get
            Set(value As User)
                _AktiverUser = value
                OnPropertyChanged("AktiverUser")
            End Set
        End Property
        Public Property ListDatabaseUser As List(Of User)
            Get
                Return _ListDatabaseUser
            End Get
            Set(value As List(Of User))
                _ListDatabaseUser = value
                OnPropertyChanged("ListDatabaseUser")
            End Set
        End Property
        ''' <summary>
        ''' Raises no PropertyChanged, so bindings to it do not update when it is set.
        ''' </summary>
        Public Property IsProgrammStart As Boolean
            Get
                Return _IsProgrammStart
            End Get
            Set(value As Boolean)
                _IsProgrammStart = value
            End Set
        End Property
        Public Property IsBlockButtonEnabled As Boolean
            Get
                Return _IsBlockButtonEnabled
            End Get
            Set(value As Boolean)
                _IsBlockButtonEnabled = value
                OnPropertyChanged("IsBlockButtonEnabled")
            End Set
        End Property

        Public Property ReadProgress As Integer
            Get
                Return _ReadProgress
            End Get
            Set(value As Integer)
                _ReadProgress = value
                OnPropertyChanged("ReadProgress")
            End Set
        End Property

        ''' <summary>
        ''' The property name lacks an "e" compared with the field; the same spelling is used in the
        ''' notification string.
        ''' </summary>
        Public Property AusgwählterMonat As Byte
            Get
                ' Turns the default 0 into 1 and stores it, so reads never return 0 unless a
                ' caller sets 0 again after the first read.
                If _AusgewählterMonat = 0 Then
                    _AusgewählterMonat = 1
                End If
                Return _AusgewählterMonat
            End Get
            Set(value As Byte)
                ' No range check is made, and any Byte is stored; MonthChanged fires before
                ' PropertyChanged, and both see the new value.
                _AusgewählterMonat = value
                RaiseEvent MonthChanged()
                OnPropertyChanged("AusgwählterMonat")
            End Set
        End Property

        Public Property AusgewähltesJahr As String
            Get
                Return _AusgewähltesJahr
            End Get
            Set(value As String)
                ' The year is kept as a string, the same form as the JahreInDatenbank entries, and
                ' YearChanged fires before the binding notification.
                _AusgewähltesJahr = value
                RaiseEvent YearChanged()
                OnPropertyChanged("AusgewähltesJahr")
            End Set
        End Property

        Public Property JahreInDatenbank As List(Of String)
            Get
                Return _JahreInDatenbank
            End Get
            Set(value As List(Of String))
                _JahreInDatenbank = value
                OnPropertyChanged("JahreInDatenbank")
            End Set
        End Property

        Public Property PrivateKategorien As ObservableCollection(Of Category)
            Get
                Return _PrivateKategorien
            End Get
            Set(value As ObservableCollection(Of Category))
                _PrivateKategorien = value
                OnPropertyChanged("PrivateKategorien")
            End Set
        End Property

        Public Property GlobaleKategorien As ObservableCollection(Of Category)
            Get
                Return _GlobaleKategorien
            End Get
            Set(value As ObservableCollection(Of Category))
                _GlobaleKategorien = value
                OnPropertyChanged("GlobaleKategorien")
            End Set
        End Property

        ''' <summary>
        ''' Builds a new list on each read, with global categories first and then private ones;
        ''' duplicates are kept, and adding to the result changes neither source.
        ''' </summary>
        Public ReadOnly Property AlleKategorien As List(Of Category)
            Get
                Dim KategorienListe As New List(Of Category)
                For Each Kategorie As Category In GlobaleKategorien
                    KategorienListe.Add(Kategorie)
                Next
                For Each Kategorie As Category In PrivateKategorien
                    KategorienListe.Add(Kategorie)
                Next
                Return KategorienListe
            End Get
        End Property

        ''' <summary>
        ''' AlleKategorien has no field of its own, so it is notified together with both source
        ''' collections whenever either one changes.
        ''' </summary>
        Private Sub KategorienListChanged(sender As Object, e As EventArgs)
            OnPropertyChanged("PrivateKategorien")
            OnPropertyChanged("GlobaleKategorien")
            OnPropertyChanged("AlleKategorien")
        End Sub

        ''' <summary>
        ''' As the Default property it can be read as infos(True, False). Each read returns a new
        ''' collection filtered by a strict &gt; 0 test; for example, A (TotalEinnahmen 50,
        ''' TotalAusgaben 0) and B (0, 20) give [A] for Einnahmen=True and [B] for False.
        ''' </summary>
        Default Public ReadOnly Property TotalKategorienValuesForJahr(ByVal AktuellerBenutzer As Boolean, ByVal Einnahmen As Boolean) As ObservableCollection(Of Category)
            Get
                Dim NeueObservableCollection = New ObservableCollection(Of Category)
                ' AktuellerBenutzer=True reads slot False, the per-user totals, and False reads
                ' slot True, the global totals.
                If AktuellerBenutzer Then
                    If Einnahmen Then
                        ' Categories whose total is zero or negative are left out, and edits to
                        ' the returned collection do not reach the stored slot.
                        For Each Kategorie In _TotalKategorienValuesForJahr.Item(False).ToList.FindAll(Function(item) item.TotalEinnahmen > 0)
                            NeueObservableCollection.Add(Kategorie)
                        Next
                    Else
                        For Each Kategorie In _TotalKategorienValuesForJahr.Item(False).ToList.FindAll(Function(item) item.TotalAusgaben > 0)
                            NeueObservableCollection.Add(Kategorie)
                        Next
                    End If
                Else
                    If Einnahmen Then
                        For Each Kategorie In _TotalKategorienValuesForJahr.Item(True).ToList.FindAll(Function(item) item.TotalEinnahmen > 0)
                            NeueObservableCollection.Add(Kategorie)
                        Next
                    Else
                        For Each Kategorie In _TotalKategorienValuesForJahr.Item(True).ToList.FindAll(Function(item) item.TotalAusgaben > 0)
                            NeueObservableCollection.Add(Kategorie)
                        Next
                    End If
                End If

                Return NeueObservableCollection
            End Get
        End Property

        ''' <summary>
        ''' Lets code outside the class raise TotalValuesKategorienChanged, because a VB event can
        ''' be raised only from its declaring class.
        ''' </summary>
        Public Sub FireTotalKategorienValuesChanged()
            RaiseEvent TotalValuesKategorienChanged()
        End Sub

        ''' <summary>
        ''' Works the same way as TotalKategorienValuesForJahr over the monthly dictionary, but it
        ''' is not the Default property and must be named explicitly.
        ''' </summary>
        Public ReadOnly Property TotalKategorienValuesForMonat(ByVal AktuellerBenutzer As Boolean, ByVal Einnahmen As Boolean) As ObservableCollection(Of Category)
            Get
                Dim NeueObservableCollection = New ObservableCollection(Of Category)
                If AktuellerBenutzer Then
                    If Einnahmen Then
                        For Each Kategorie In _TotalKategorienValuesForMonat.Item(False).ToList.FindAll(Function(item) item.TotalEinnahmen > 0)
                            NeueObservableCollection.Add(Kategorie)
                        Next
                    Else
                        For Each Kategorie In _TotalKategorienValuesForMonat.Item(False).ToList.FindAll(Function(item) item.TotalAusgaben > 0)
                            NeueObservableCollection.Add(Kategorie)
                        Next
                    End If
                Else
                    If Einnahmen Then
                        For Each Kategorie In _TotalKategorienValuesForMonat.Item(True).ToList.FindAll(Function(item) item.TotalEinnahmen > 0)
                            NeueObservableCollection.Add(Kategorie)
                        Next
                    Else
                        For Each Kategorie In _TotalKategorienValuesForMonat.Item(True).ToList.FindAll(Function(item) item.TotalAusgaben > 0)
                            NeueObservableCollection.Add(Kategorie)
                        Next
                    End If
                End If

                Return NeueObservableCollection
            End Get
        End Property

        ''' <summary>
        ''' Replaces the whole slot collection and raises no notification; isGlobal True writes the
        ''' slot that reads with AktuellerBenutzer=False.
        ''' </summary>
        Public WriteOnly Property WriteTotalKategorienValuesForJahr(ByVal isGlobal As Boolean) As ObservableCollection(Of Category)
            Set(value As ObservableCollection(Of Category))
                ' Item assignment replaces an existing key; both keys are present from the
                ' constructor.
                _TotalKategorienValuesForJahr.Item(isGlobal) = value
            End Set
        End Property

        Public WriteOnly Property WriteTotalKategorienValuesForMonat(ByVal isGlobal As Boolean) As ObservableCollection(Of Category)
            Set(value As ObservableCollection(Of Category))
                _TotalKategorienValuesForMonat.Item(isGlobal) = value
            End Set
        End Property

        ''' <summary>
        ''' A change to any of the four slot collections notifies both the month and year
        ''' properties, since the handler cannot tell which one changed.
        ''' </summary>
        Private Sub TotalKategorienValuesChanged(sender As Object, e As EventArgs)
            OnPropertyChanged("TotalKategorienValuesForMonat")
            OnPropertyChanged("TotalKategorienValuesForJahr")
        End Sub

        Public Property PrivateKategorienHistory As Dictionary(Of Byte, List(Of Category))
            Get
                Return _PrivateKategorienHistory
            End Get
            Set(value As Dictionary(Of Byte, List(Of Category)))
                _PrivateKategorienHistory = value
                OnPropertyChanged("PrivateKategorienHistory")
            End Set
        End Property

        Public Property GlobalKategorienHistory As Dictionary(Of Byte, List(Of Category))
            Get
                Return _GlobalKategorienHistory
            End Get
            Set(value As Dictionary(Of Byte, List(Of Category)))
                _GlobalKategorienHistory = value
                OnPropertyChanged("GlobalKategorienHistory")
            End Set
        End Property

        Public Property LaufendeEinnahmen As ObservableCollection(Of Record)
            Get
                Return _LaufendeEinnahmen
            End Get
            Set(value As ObservableCollection(Of Record))
                _LaufendeEinnahmen = value
                OnPropertyChanged("LaufendeEinnahmen")
            End Set
        End Property

        Public Property LaufendeAusgaben As ObservableCollection(Of Record)
            Get
                Return _LaufendeAusgaben
            End Get
            Set(value As ObservableCollection(Of Record))
                _LaufendeAusgaben = value
                OnPropertyChanged("LaufendeAusgaben")
            End Set
        End Property

        ''' <summary>
        ''' Takes no parameters; VB's relaxed delegate conversion lets AddressOf bind it to
        ''' CollectionChanged anyway.
        ''' </summary>
        Private Sub LaufendeEinnahmenChanged()
            OnPropertyChanged("LaufendeEinnahmen")
        End Sub

        Private Sub LaufendeAusgabenChanged()
            OnPropertyChanged("LaufendeAusgaben")
        End Sub

        Public Property Vorlagen As ObservableCollection(Of Record)
            Get
                Return _Vorlagen
            End Get
            Set(value As ObservableCollection(Of Record))
                _Vorlagen = value
                OnPropertyChanged("Vorlagen")
            End Set
        End Property

        ''' <summary>
        ''' Bound the same way as the handlers above, and it re-raises Vorlagen so bindings re-read
        ''' the list after items change.
        ''' </summary>
        Private Sub VorlagenChanged()
            OnPropertyChanged("Vorlagen")
        End Sub

    End Class

    ''' <summary>
    ''' User preferences; only some setters notify bindings, and Sprache, AnimateCharts, Backupname
    ''' and the stream and exit-code properties raise nothing.
    ''' </summary>
    Public Class Settings
        Implements INotifyPropertyChanged


        Protected Sub OnPropertyChanged(ByVal Prop As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Prop))
        End Sub


        Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        Private _AusgabenFarbe As Color
        Private _EinnahmenFarbe As Color
        Private _Backuppfad As String = String.Empty
        Private _Backupname As String = String.Empty
        Private _Backupintervall As Integer
        Private _BackupByClose As Boolean
        Private _BackupCounter As Integer
        Private _BackupMaxCounter As Integer
        Private _Sprache As String = String.Empty
        Private _AutoSearch As Boolean = False

        ''' <summary>
        ''' The stream is stored as given; nothing here opens, rewinds or disposes it.
        ''' </summary>
        Private _XmlTableSchemaStream As Stream
        Property XmlTableSchemaStream() As Stream
            Get
                Return _XmlTableSchemaStream
            End Get
            Set(ByVal value As Stream)
                _XmlTableSchemaStream = value
            End Set
        End Property

        Private _XmlMenuSchemaStream As Stream
        Property XmlMenuSchemaStream() As Stream
            Get
                Return _XmlMenuSchemaStream
            End Get
            Set(ByVal value As Stream)
                _XmlMenuSchemaStream = value
            End Set
        End Property

        ''' <summary>
        ''' Starts at 0 and raises no notification when set.
        ''' </summary>
        Private _ApplicationExitCode As Int32 = 0
        Property ApplicationExitCode() As Int32
            Get
                Return _ApplicationExitCode
            End Get
            Set(ByVal value As Int32)
                _ApplicationExitCode = value
            End Set
        End Property

        Public Property AutoSearch As Boolean
            Get
                Return _AutoSearch
            End Get
            Set(value As Boolean)
                _AutoSearch = value
                OnPropertyChanged("AutoSearch")
            End Set
        End Property

        Public Property Sprache As String
            Get
                Return _Sprache
            End Get
            Set(ByVal value As String)
                _Sprache = value
            End Set
        End Property

        Private _AnimateCharts As Boolean = True
        Public Property AnimateCharts As Boolean
            Get
                Return _AnimateCharts
            End Get
            Set(ByVal value As Boolean)
                _AnimateCharts = value
            End Set
        End Property

        ''' <summary>
        ''' Declared without a type, so it is Object and takes any value; the getter returns the
        ''' stored Color boxed.
        ''' </summary>
        Public Property AusgabenFarbe()
            Get
                Return _AusgabenFarbe
            End Get
            Set(ByVal value)
                Try
                    ' The value goes through ToString and then ColorConverter; for example, "Red"
                    ' gives Colors.Red, and a Color's own ToString "#AARRGGBB" converts back to
                    ' the same colour.
                    _AusgabenFarbe = ColorConverter.ConvertFromString(value.ToString)
                Catch ex As Exception
                    ' Any conversion failure, including a Nothing value that throws on ToString or
                    ' an unknown name, falls back to black instead of propagating.
                    _AusgabenFarbe = Colors.Black
                End Try
            End Set
        End Property

        Public Property EinnahmenFarbe()
            Get
                Return _EinnahmenFarbe
            End Get
            Set(ByVal value)
                Try
                    ' Uses the same string conversion and black fallback as AusgabenFarbe, and no
                    ' PropertyChanged is raised.
                    _EinnahmenFarbe = ColorConverter.ConvertFromString(value.ToString)
                Catch ex As Exception
                    _EinnahmenFarbe = Colors.Black
                End Try
            End Set
        End Property

        Public Property Backuppfad() As String
            Get
                Return _Backuppfad
            End Get
            Set(ByVal value As String)
                _Backuppfad = value
                OnPropertyChanged("Backuppfad")
            End Set
        End Property

        Public Property Backupname() As String
            Get
                Return _Backupname
            End Get
            Set(ByVal value As String)
                ' Raises no notification, so a binding to BackupPathComplete does not refresh when
                ' only the name changes.
                _Backupname = value
            End Set
        End Property

        Public Property Backupintervall() As Integer
            Get
                Return _Backupintervall
            End Get
            Set(ByVal value As Integer)
                _Backupintervall = value
                OnPropertyChanged("Backupintervall")
            End Set
        End Property

        Public Property BackupByClose() As Boolean
            Get
                Return _BackupByClose
            End Get
            Set(ByVal value As Boolean)
                _BackupByClose = value
                OnPropertyChanged("BackupByClose")
            End Set
        End Property

        Public Property BackupCounter() As Integer
            Get
                Return _BackupCounter
            End Get
            Set(ByVal value As Integer)
                _BackupCounter = value
                ' Notifies BackupPathComplete rather than BackupCounter because the full path
                ' includes the counter; a binding to BackupCounter itself is not refreshed.
                OnPropertyChanged("BackupPathComplete")
            End Set
        End Property

        Public Property BackupMaxCounter() As Integer
            Get
                Return _BackupMaxCounter
            End Get
            Set(ByVal value As Integer)
                _BackupMaxCounter = value
                OnPropertyChanged("BackupMaxCounter")
            End Set
        End Property

        ''' <summary>
        ''' Derived on every read from Backuppfad, BackupCounter and Backupname, so it is only as
        ''' current as the last notification raised for it.
        ''' </summary>
        Public ReadOnly Property BackupPathComplete() As String
            Get
                ' VB string comparison treats Nothing as equal to "", so both an empty and an
                ' unset path give "".
                If Not Backuppfad = "" Then
                    ' With Backuppfad "Backups", BackupCounter 3 and Backupname "daten.bak", the
                    ' counter and name are joined with "_" into "3_daten.bak", and Path.Combine
                    ' gives "Backups\3_daten.bak"; an empty name yields "Backups\3_".
                    Return Path.Combine(Backuppfad, BackupCounter & "_" & Backupname)
                End If
                Return ""
            End Get
        End Property

    End Class

End Namespace
