' Defines plain data holders for the program's views: workspace buttons and context-menu entries
' that wrap an ICommand, monthly totals and bar-chart rows, categories, booking records, users,
' font settings and database connection details. SwitchWorkspaceButton reads everything it exposes
' from a Command object handed in through SetCommand, and Command converts implicitly into
' CustomTypes.Command. MonthTotal supplies four stored sums and two derived differences, which
' BarChartRecord extends with a month number, label visibility flags and a currency label. Record
' and User raise PropertyChanged from their setters so bound views refresh, while the other
' classes raise no notifications. DatenbankInfo assembles a connection string from its parts and
' reports the file size at the database path.
Imports System.ComponentModel
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging

Namespace Finanzmanager.PrivateTypes.[Class]
    ''' <summary>
    ''' Exposes a Command's ICommand, tag and display name under the property names a button binding
    ''' reads, and stores nothing but the wrapped Command and an icon string.
    ''' </summary>
    Public Class SwitchWorkspaceButton

#Region "Initialisierung"

        ''' <summary>
        ''' Leaves _Command empty, so SetCommand must be assigned before Command, Name or Content is
        ''' read, because each of them dereferences _Command and would throw a
        ''' NullReferenceException otherwise.
        ''' </summary>
        Sub New()

        End Sub

#End Region


#Region "Schaltflächeneigenschaften"

        Private _Command As Command

        ''' <summary>
        ''' The icon string defaults to empty and is independent of _Command, so setting it has no
        ''' effect on the command parts.
        ''' </summary>
        Private _Icon As String = String.Empty

        Public Property Icon As String
            Get
                Return _Icon
            End Get
            Set(value As String)
                _Icon = value
            End Set
        End Property

        ''' <summary>
        ''' Write-only: the wrapped Command cannot be read back as a whole, only its parts through
        ''' Command, Name and Content.
        ''' </summary>
        Public WriteOnly Property SetCommand As Command
            Set(value As Command)
                _Command = value
            End Set
        End Property

#End Region


        ''' <summary>
        ''' Returns the ICommand stored in the wrapped Command's gg property, not the Command object
        ''' itself.
        ''' </summary>
        Public ReadOnly Property Command As ICommand
            Get
                Return _Command.gg
            End Get
        End Property

        ''' <summary>
        ''' Returns the instance itself, so a binding to Parameter hands this very button to
        ''' whatever consumes it as an argument.
        ''' </summary>
        Public ReadOnly Property Parameter As SwitchWorkspaceButton
            Get
                Return Me
            End Get
        End Property

        ''' <summary>
        ''' Name maps to CommandTag and Content maps to DisplayName, so both change as soon as a
        ''' different Command is passed to SetCommand.
        ''' </summary>
        Public ReadOnly Property Name As String
            Get
                Return _Command.CommandTag
            End Get
        End Property

        Public ReadOnly Property Content As String
            Get
                Return _Command.DisplayName
            End Get
        End Property


    End Class

    ''' <summary>
    ''' Groups a tag, a display text and an ICommand; the constructor refuses a missing ICommand and
    ''' accepts empty strings for the other two parts.
    ''' </summary>
    Public Class Command

        Private _Command As ICommand = Nothing

        Private _DisplayName As String = String.Empty
        Private _CommandTag As String = String.Empty

        Public Sub New(CommandTag As String, DisplayName As String, Command As ICommand)

            ' IsNothing is the only check made: New Command("", "", cmd) succeeds, while New
            ' Command("x", "y", Nothing) throws before any property is set.
            If IsNothing(Command) Then
                Throw New Exception("Command nicht gesetzt!")
            End If
            Me.DisplayName = DisplayName
            Me.CommandTag = CommandTag
            ' Assigns through the public properties rather than the fields; these setters have no
            ' side effects, so the result is the same as writing the fields directly.
            Me.gg = Command

        End Sub

        Public Property gg As ICommand
            Get
                Return _Command
            End Get
            Set(value As ICommand)
                _Command = value
            End Set
        End Property

        Public Property DisplayName As String
            Get
                Return _DisplayName
            End Get
            Set(value As String)
                _DisplayName = value
            End Set
        End Property

        Public Property CommandTag As String
            Get
                Return _CommandTag
            End Get
            Set(value As String)
                _CommandTag = value
            End Set
        End Property

        ''' <summary>
        ''' The view models' command list (ViewModelBase._Commands) holds the later generation's
        ''' Command, which has the same three parts.
        ''' </summary>
        Public Shared Widening Operator CType(Value As Command) As CustomTypes.Command
            ' Builds a new CustomTypes.Command on each conversion and passes the same ICommand
            ' reference from gg, so both objects execute the same command instance.
            Return New CustomTypes.Command(Value.CommandTag, Value.DisplayName, Value.gg)
        End Operator
    End Class

    ''' <summary>
    ''' Holds four monthly sums and derives two differences from them; the derived values are
    ''' computed on every read, so they always reflect the current sums.
    ''' </summary>
    Public Class MonthTotal


        ''' <summary>
        ''' Assigning Nothing to a Decimal yields 0, so a new instance reports zero for every sum.
        ''' </summary>
        Private _Einnahmen As Decimal = Nothing
        Private _Ausgaben As Decimal = Nothing
        Private _Fixkosten As Decimal = Nothing
        Private _Fixbezüge As Decimal = Nothing

        Public Property Einnahmen As Decimal
            Get
                Return _Einnahmen
            End Get
            Set(value As Decimal)
                _Einnahmen = value
            End Set
        End Property

        Public Property Ausgaben As Decimal
            Get
                Return _Ausgaben
            End Get
            Set(value As Decimal)
                _Ausgaben = value
            End Set
        End Property

        Public Property Fixkosten As Decimal
            Get
                Return _Fixkosten
            End Get
            Set(value As Decimal)
                _Fixkosten = value
            End Set
        End Property

        Public Property Fixbezüge As Decimal
            Get
                Return _Fixbezüge
            End Get
            Set(value As Decimal)
                _Fixbezüge = value
            End Set
        End Property

        ''' <summary>
        ''' Expenses that are not fixed costs: with Ausgaben 500 and Fixkosten 200 this returns 300.
        ''' Fixbezüge plays no part here or in Verbleibend.
        ''' </summary>
        Public ReadOnly Property sonstigeAusgaben As Decimal
            Get
                Return Ausgaben - Fixkosten
            End Get
        End Property

        ''' <summary>
        ''' Income minus all expenses, which goes negative on overspending: Einnahmen 1000 and
        ''' Ausgaben 1200 give -200. Fixkosten is not subtracted separately.
        ''' </summary>
        Public ReadOnly Property Verbleibend As Decimal
            Get
                Return Einnahmen - Ausgaben
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Plain container without change notification; TotalAusgaben and TotalEinnahmen start at 0 and
    ''' change only when assigned from outside.
    ''' </summary>
    Public Class Category

        Private _ID As Integer = 0
        Private _Name As String = String.Empty
        Private _Owner As Integer = 0   'UserID des Eigentümers
        Private _isGlobal As Boolean = False


        Private _TotalAusgaben As Decimal = 0
        Private _TotalEinnahmen As Decimal = 0
        Public Property ID As Integer
            Get
                Return _ID
            End Get
            Set(value As Integer)
                _ID = value
            End Set
        End Property

        Public Property Name As String
            Get
                Return _Name
            End Get
            Set(value As String)
                _Name = value
            End Set
        End Property

        Public Property Owner As Integer
            Get
                Return _Owner
            End Get
            Set(value As Integer)
                _Owner = value
            End Set
        End Property

        Public Property isGlobal As Boolean
            Get
                Return _isGlobal
            End Get
            Set(value As Boolean)
                _isGlobal = value
            End Set
        End Property

        Public Property TotalAusgaben As Decimal
            Get
                Return _TotalAusgaben
            End Get
            Set(value As Decimal)
                _TotalAusgaben = value
            End Set
        End Property

        Public Property TotalEinnahmen As Decimal
            Get
                Return _TotalEinnahmen
            End Get
            Set(value As Decimal)
                _TotalEinnahmen = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Every property except Farbe raises PropertyChanged with its own name after the field is
    ''' stored, so bound views update; InsertInMe is the bulk-copy path that bypasses these
    ''' notifications.
    ''' </summary>
    Public Class Record
        Implements ComponentModel.INotifyPropertyChanged

        Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Raises the event with the given name, and the setters pass literal strings, so renaming
        ''' a property requires changing its string too, or bindings to it will not refresh.
        ''' </summary>
        Private Sub OnPropertyChanged(Name As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))
        End Sub

        Private _ID As Integer = 0
        Private _Verwendungszweck As String = String.Empty
        ''' <summary>
        ''' Now is evaluated per instance at construction, so a new Record carries its creation date
        ''' and time until Datum is set.
        ''' </summary>
        Private _Datum As Date = Now
        Private _Betrag As Decimal = 0
        Private _Kategorie As String = String.Empty
        Private _KategorieID As Integer = 0
        Private _Notiz As String = String.Empty
        Private _Art As String = String.Empty
        Private _ArtÜbersetzt As String = String.Empty
        Private _Typ As String = String.Empty
        Private _UserID As Integer = 0
        ''' <summary>
        ''' Byte holds 0 through 255, and a new Record starts at 0.
        ''' </summary>
        Private _Monat As Byte = 0
        Private _Bezeichnung As String = String.Empty
        Private _Farbe As Color = Colors.Black

        ''' <summary>
        ''' This setter raises no PropertyChanged, unlike every other Record property, and
        ''' InsertInMe does not copy Farbe.
        ''' </summary>
        Public Property Farbe As Color
            Get
                Return _Farbe
            End Get
            Set(value As Color)
                _Farbe = value
            End Set
        End Property


        Public Property ID As Integer
            Get
                Return _ID
            End Get
            Set(value As Integer)
                _ID = value
                OnPropertyChanged("ID")
            End Set
        End Property

        Public Property Verwendungszweck As String
            Get
                Return _Verwendungszweck
            End Get
            Set(value As String)
                _Verwendungszweck = value
                OnPropertyChanged("Verwendungszweck")
            End Set
        End Property

        Public Property Datum As Date
            Get
                Return _Datum
            End Get
            Set(value As Date)
                _Datum = value
                OnPropertyChanged("Datum")
            End Set
        End Property

        Public Property Betrag As Decimal
            Get
                Return _Betrag
            End Get
            Set(value As Decimal)
                _Betrag = value
                OnPropertyChanged("Betrag")
            End Set
        End Property

        Public Property Kategorie As String
            Get
                Return _Kategorie
            End Get
            Set(value As String)
                _Kategorie = value
                OnPropertyChanged("Kategorie")
            End Set
        End Property

        Public Property KategorieID As Integer
            Get
                Return _KategorieID
            End Get
            Set(value As Integer)
                _KategorieID = value
                OnPropertyChanged("KategorieID")
            End Set
        End Property

        Public Property Notiz As String
            Get
                Return _Notiz
            End Get
            Set(value As String)
                _Notiz = value
                OnPropertyChanged("Notiz")
            End Set
        End Property

        Public Property Art As String
            Get
                Return _Art
            End Get
            Set(value As String)
                _Art = value
                OnPropertyChanged("Art")
            End Set
        End Property

        Public Property ArtÜbersetzt As String
            Get
                Return _ArtÜbersetzt
            End Get
            Set(value As String)
                _ArtÜbersetzt = value
                OnPropertyChanged("ArtÜbersetzt")
            End Set
        End Property

        Public Property Typ As String
            Get
                Return _Typ
            End Get
            Set(value As String)
                _Typ = value
                OnPropertyChanged("Typ")
            End Set
        End Property

        Public Property UserID As Integer
            Get
                Return _UserID
            End Get
            Set(value As Integer)
                _UserID = value
                OnPropertyChanged("UserID")
            End Set
        End Property

        Public Property Monat As Byte
            Get
                Return _Monat
            End Get
            Set(value As Byte)
                _Monat = value
                OnPropertyChanged("Monat")
            End Set
        End Property

        Public Property Bezeichnung As String
            Get
                Return _Bezeichnung
            End Get
            Set(value As String)
                _Bezeichnung = value
                OnPropertyChanged("Bezeichnung")
            End Set
        End Property

        ''' <summary>
        ''' Copies every field except _Farbe from value straight into the backing fields, so no
        ''' PropertyChanged fires and a bound view keeps showing the old values until each property
        ''' is notified some other way. Passing Nothing throws a NullReferenceException on the first
        ''' read.
        ''' </summary>
        Public WriteOnly Property InsertInMe As Record
            Set(value As Record)

                Dim Eigenschaft As Record = value
                _Art = Eigenschaft.Art
                _ArtÜbersetzt = Eigenschaft.ArtÜbersetzt
                _Betrag = Eigenschaft.Betrag
                _Bezeichnung = Eigenschaft.Bezeichnung
                _Datum = Eigenschaft.Datum
                _ID = Eigenschaft.ID
                _Kategorie = Eigenschaft.Kategorie
                _KategorieID = Eigenschaft.KategorieID
                _Monat = Eigenschaft.Monat
                _Notiz = Eigenschaft.Notiz
                _Typ = Eigenschaft.Typ
                _UserID = Eigenschaft.UserID
                _Verwendungszweck = Eigenschaft.Verwendungszweck

                Eigenschaft = Nothing

            End Set
        End Property

    End Class

    ''' <summary>
    ''' Follows Record's notification pattern: each of the five setters stores the value and then
    ''' raises PropertyChanged with the property's name.
    ''' </summary>
    Public Class User
        Implements INotifyPropertyChanged

        Private _Name As String = String.Empty
        ''' <summary>
        ''' ID starts at -2 and HideMyData at True, so a fresh User differs from a zeroed one in
        ''' these two fields.
        ''' </summary>
        Private _ID As Integer = -2
        Private _Passwort As String = String.Empty
        Private _isDefault As Boolean = False
        Private _HideMyData As Boolean = True

        Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        Private Sub OnPropertyChanged(Name As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))
        End Sub


        Public Property Name As String
            Get
                Return _Name
            End Get
            Set(value As String)
                _Name = value
                OnPropertyChanged("Name")
            End Set
        End Property

        Public Property ID As Integer
            Get
                Return _ID
            End Get
            Set(value As Integer)
                _ID = value
                OnPropertyChanged("ID")
            End Set
        End Property

        Public Property Passwort As String
            Get
                Return _Passwort
            End Get
            Set(value As String)
                _Passwort = value
                OnPropertyChanged("Passwort")
            End Set
        End Property

        Public Property isDefault As Boolean
            Get
                Return _isDefault
            End Get
            Set(value As Boolean)
                _isDefault = value
                OnPropertyChanged("isDefault")
            End Set
        End Property

        Public Property HideMyData As Boolean
            Get
                Return _HideMyData
            End Get
            Set(value As Boolean)
                _HideMyData = value
                OnPropertyChanged("HideMyData")
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Inherits the four sums, sonstigeAusgaben and Verbleibend from MonthTotal and adds a month,
    ''' two label flags and a formatted label; none of its properties raise change notifications.
    ''' </summary>
    Public Class BarChartRecord
        Inherits MonthTotal

        ''' <summary>
        ''' Starts at 1, unlike Record.Monat, which starts at 0.
        ''' </summary>
        Private _Monat As Byte = 1

        Public Property Monat As Byte
            Get
                Return _Monat
            End Get
            Set(value As Byte)
                _Monat = value
            End Set
        End Property

        Public ReadOnly Property Monatsname As String
            Get
                ' Passes the Byte month number to MonatsnummerToName and returns that result
                ' unchanged.
                Return Funktionen.Allgemeines.MonatsnummerToName(Monat)
            End Get
        End Property

        ''' <summary>
        ''' True only when expenses are positive and strictly exceed income: Ausgaben 300 with
        ''' Einnahmen 200 gives True, while equal sums or Ausgaben 0 give False. Together with
        ''' isLabelEinnahmenEnabled, at most one flag is True, and both are False when the sums are
        ''' equal.
        ''' </summary>
        Public ReadOnly Property isLabelAusgabenEnabled As Boolean
            Get
                If Ausgaben > 0 AndAlso Ausgaben > Einnahmen Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property

        Public ReadOnly Property isLabelEinnahmenEnabled As Boolean
            Get
                ' Mirrors the expense check: Einnahmen 200 with Ausgaben 0 gives True, and zero or
                ' negative income never qualifies.
                If Einnahmen > 0 AndAlso Einnahmen > Ausgaben Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property

        Public ReadOnly Property LabelText As String
            Get
                ' Formats Verbleibend as currency in the current culture, so Einnahmen 1000 and
                ' Ausgaben 1200 yield that culture's form of -200 with its currency symbol.
                Return String.Format("{0:c}", Verbleibend)
            End Get

        End Property

    End Class

    ''' <summary>
    ''' Serves only as a container for nested structures; SchriftSettings is a value type, so
    ''' assigning it copies all five fields.
    ''' </summary>
    Public Class Structures

        Public Structure SchriftSettings
            Public Schriftart As String
            Public Schriftgröße As Double
            Public Schriftfarbe As Windows.Media.Color
            Public SchriftGewicht As Windows.FontWeight
            Public SchriftStil As Windows.FontStyle
        End Structure

    End Class


    ''' <summary>
    ''' Wraps an ICommand fixed at construction together with a name, header, tag and icon path;
    ''' Command has no setter, so the constructor is the only way to supply it.
    ''' </summary>
    Public Class ContextMenuItem

        Private _Command As ICommand
        Private _Name As String = String.Empty
        Private _Header As String = String.Empty
        Private _Tag As Object = Nothing
        Private _IconPath As String = String.Empty

        Public ReadOnly Property Command As ICommand
            Get
                Return _Command
            End Get
        End Property

        Public Property Name As String
            Get
                Return _Name
            End Get
            Set(value As String)
                _Name = value
            End Set
        End Property

        Public Property Header As String
            Get
                Return _Header
            End Get
            Set(value As String)
                _Header = value
            End Set
        End Property


        Public Property Tag As Object
            Get
                Return _Tag
            End Get
            Set(value As Object)
                _Tag = value
            End Set
        End Property

        Public Property IconPath As String
            Get
                Return _IconPath
            End Get
            Set(value As String)
                _IconPath = value
            End Set
        End Property

        ''' <summary>
        ''' Builds a new Image and BitmapImage on every read, so each access yields a separate
        ''' element. An empty or whitespace path returns Nothing, and a path that is not a valid
        ''' relative or absolute URI makes New Uri throw.
        ''' </summary>
        Public ReadOnly Property Icon As Image
            Get
                If String.IsNullOrWhiteSpace(IconPath) Then
                    Return Nothing
                Else
                    Return New Image With {.Source = New BitmapImage(New Uri(IconPath, UriKind.RelativeOrAbsolute))}
                End If
            End Get
        End Property

        Public Sub New(Command As ICommand)
            _Command = Command
        End Sub

    End Class

    ''' <summary>
    ''' Holds the database location, credentials and limits; Provider and ProviderPassword are
    ''' write-only and surface only inside Connection.
    ''' </summary>
    Public Class DatenbankInfo

        Private _Provider As String = String.Empty
        Private _ProviderPassword As String = String.Empty

        Private _Pfad As String = String.Empty
        Private _Name As String = String.Empty
        Private _Passwort As String = String.Empty
        Private _LastBackup As String = String.Empty
        Private _MaxSize As Long
        Private _MasterPW As String = String.Empty
        Private _AESPasswortString As String = String.Empty
        Private _MaxPWLenght As Integer

        Private _DatabaseInfos As Global.Contracts.Publictypes.DatabaseInfo

        Private _RequiredDatabaseVersion As New Version(0, 0, 0, 0)

        Public Property Pfad As String
            Get
                Return _Pfad
            End Get
            Set(value As String)
                _Pfad = value
            End Set
        End Property

        Public Property Name As String
            Get
                Return _Name
            End Get
            Set(value As String)
                _Name = value
            End Set
        End Property

        Public Property Passwort As String
            Get
                Return _Passwort
            End Get
            Set(value As String)
                _Passwort = value
            End Set
        End Property


        Public Property LastBackup As String
            Get
                Return _LastBackup
            End Get
            Set(value As String)
                _LastBackup = value
            End Set
        End Property

        ''' <summary>
        ''' Falls back to the text 0.0Kb when Pfad is empty or names no existing file; otherwise it
        ''' delegates to Get_Dateiinfo_MB with only the path, so the result always carries a KB or
        ''' MB suffix.
        ''' </summary>
        Public ReadOnly Property Größe As String
            Get
                Dim result As String = "0.0Kb"
                If Not String.IsNullOrWhiteSpace(Pfad) AndAlso IO.File.Exists(Pfad) Then
                    result = Get_Dateiinfo_MB(Pfad)
                End If
                Return result
            End Get
        End Property

        Public Property MaxSize As Long
            Get
                Return _MaxSize
            End Get
            Set(value As Long)
                _MaxSize = value
            End Set
        End Property

        ''' <summary>
        ''' Concatenates provider prefix, path, provider-password prefix and password in that order
        ''' with no separators, so Provider and ProviderPassword must already contain whatever
        ''' delimiters the connection string needs. With all parts empty the result is an empty
        ''' string.
        ''' </summary>
        Public ReadOnly Property Connection As String
            Get
                Return _Provider & Pfad & _ProviderPassword & Passwort
            End Get
        End Property

        Public Property MasterPW As String
            Get
                Return _MasterPW
            End Get
            Set(value As String)
                _MasterPW = value
            End Set
        End Property

        Public Property AESPasswortString As String
            Get
                Return _AESPasswortString
            End Get
            Set(value As String)
                _AESPasswortString = value
            End Set
        End Property

        Public Property MaxPWLenght As Integer
            Get
                Return _MaxPWLenght
            End Get
            Set(value As Integer)
                _MaxPWLenght = value
            End Set
        End Property

        Public WriteOnly Property Provider As String
            Set(value As String)
                _Provider = value
            End Set
        End Property

        Public WriteOnly Property ProviderPassword As String
            Set(value As String)
                _ProviderPassword = value
            End Set
        End Property


        Public Property DatabaseInfos As Global.Contracts.Publictypes.DatabaseInfo
            Get
                Return _DatabaseInfos
            End Get
            Set(value As Global.Contracts.Publictypes.DatabaseInfo)
                _DatabaseInfos = value
            End Set
        End Property

        Public Property RequiredDatabaseVersion As Version
            Get
                Return _RequiredDatabaseVersion
            End Get
            Set(value As Version)
                _RequiredDatabaseVersion = value
            End Set
        End Property

        ''' <summary>
        ''' Converts a byte count, read from Dateipfad or else taken from Größe, into kilobytes or
        ''' megabytes as text; Größenbezeichungweglassen drops the unit and switches to four
        ''' decimals.
        ''' </summary>
        Private Function Get_Dateiinfo_MB(Optional Dateipfad As String = "", Optional Größe As Double = 0, Optional Größenbezeichungweglassen As Boolean = False) As String


            ' INFO: Größe in Byte

            Dim gr As Double

            ' A non-empty path wins over Größe; FileLen throws if the file does not exist, which
            ' the Größe property rules out by checking IO.File.Exists first.
            If Dateipfad <> "" Then
                gr = FileLen(Dateipfad)
            Else
                gr = Größe
            End If

            Dim txt As String
            Select Case gr
                ' The cut-off is 1,000,000 bytes while the divisors are 1024: 500,000 bytes gives
                ' 488.281 KB, 2,097,152 bytes gives 2.000 MB, and 1,000,000 bytes already lands in
                ' the MB branch as 0.954 MB.
                Case Is < 1000000
                    gr = gr / 1024
                    If Größenbezeichungweglassen = True Then
                        txt = Format(gr, "0.0000")
                    Else
                        ' Format copies the letters K and B literally and uses the current
                        ' culture's decimal separator, for example 488,281 KB under a German
                        ' culture.
                        txt = Format(gr, "0.000 KB")
                    End If
                Case Else
                    gr = gr / 1024 / 1024
                    If Größenbezeichungweglassen = True Then
                        txt = Format(gr, "0.0000")
                    Else
                        txt = Format(gr, "0.000 MB")
                    End If
            End Select
            Return txt
        End Function
    End Class

End Namespace
