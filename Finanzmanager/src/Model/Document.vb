' Holds one stored file: its name, type, category, note, creation time, size and raw bytes, with
' each setter raising PropertyChanged so bound views see the new value. The copy constructor
' builds a second instance by reading every property of another one. Both instances then describe
' the same file. The size in Lenght and the bytes in Daten are set independently, and nothing here
' keeps them consistent.
Imports System.ComponentModel

Namespace Finanzmanager.Model
''' <summary>
''' Definition of an document
''' </summary>
Public Class Document : Implements INotifyPropertyChanged

#Region " INotifyPropertiechanged implementation "

    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Raises the event with this instance as sender and the given name. Every property setter
    ''' below calls it after storing the new value.
    ''' </summary>
    Private Sub OnPropertyChanged(ByVal PropertyName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(PropertyName))
    End Sub
#End Region

#Region " New "
    Public Sub New()
        MyBase.New()

    End Sub

    Public Sub New(ByVal Dokument As Document)
        MyBase.New()

        ' Copies through the public setters, so each assignment raises PropertyChanged. No handler
        ' can be attached yet while the constructor runs.
        With Dokument
            Me.Dateiname = .Dateiname
            Me.Dateityp = .Dateityp
            ' Byte() is a reference type, so both documents share one array afterwards. Changing a
            ' byte through either instance is visible in the other.
            Me.Daten = .Daten
            Me.Erstellt = .Erstellt
            Me.ID = .ID
            Me.KategorieID = .KategorieID
            Me.Kategorie = .Kategorie
            Me.Lenght = .Lenght
            Me.Name = .Name
            Me.Notiz = .Notiz
        End With
    End Sub
#End Region

#Region " Properties "
    Private _Name As String = String.Empty
    ''' <summary>
    ''' Name of the document
    ''' </summary>
    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(value As String)
            _Name = value
            OnPropertyChanged("Name")
        End Set
    End Property

    Private _ID As Integer = 0
    ''' <summary>
    ''' ID of the document
    ''' </summary>
    Public Property ID() As Integer
        Get
            Return _ID
        End Get
        Set(value As Integer)
            _ID = value
            OnPropertyChanged("")
        End Set
    End Property

    ''' <summary>
    ''' Kept separately from Daten. Assigning new bytes does not update this value.
    ''' </summary>
    Private _Lenght As Long = 0
    ''' <summary>
    ''' Lenght of documentdata
    ''' </summary>
    Public Property Lenght() As Long
        Get
            Return _Lenght
        End Get
        Set(value As Long)
            _Lenght = value
            OnPropertyChanged("Lenght")
        End Set
    End Property

    Private _Dateiname As String = String.Empty
    ''' <summary>
    ''' Filename
    ''' </summary>
    Public Property Dateiname() As String
        Get
            Return _Dateiname
        End Get
        Set(value As String)
            _Dateiname = value
            OnPropertyChanged("Dateiname")
        End Set
    End Property

    Private _Dateityp As String = String.Empty
    ''' <summary>
    ''' Filetyp
    ''' </summary>
    Public Property Dateityp() As String
        Get
            Return _Dateityp
        End Get
        Set(value As String)
            _Dateityp = value
            OnPropertyChanged("Dateityp")
        End Set
    End Property

    ''' <summary>
    ''' Evaluated per instance when it is constructed, so a new document carries its creation time
    ''' unless Erstellt is assigned later.
    ''' </summary>
    Private _Erstellt As Date = Now
    ''' <summary>
    ''' Created date of the file
    ''' </summary>
    Public Property Erstellt() As Date
        Get
            Return _Erstellt
        End Get
        Set(value As Date)
            _Erstellt = value
            OnPropertyChanged("Erstellt")
        End Set
    End Property

    Private _Notiz As String = String.Empty
    ''' <summary>
    ''' Comment
    ''' </summary>
    Public Property Notiz() As String
        Get
            Return _Notiz
        End Get
        Set(value As String)
            _Notiz = value
            OnPropertyChanged("Notiz")
        End Set
    End Property

    ''' <summary>
    ''' Starts as Nothing, so readers of Daten must handle a document with no content loaded.
    ''' </summary>
    Private _Daten As Byte() = Nothing
    ''' <summary>
    ''' Data of file
    ''' </summary>
    Public Property Daten() As Byte()
        Get
            Return _Daten
        End Get
        Set(value As Byte())
            _Daten = value
            OnPropertyChanged("Daten")
        End Set
    End Property

    Private _KategorieID As Integer = 0
    ''' <summary>
    ''' ID of corresponding category
    ''' </summary>
    Public Property KategorieID() As Integer
        Get
            Return _KategorieID
        End Get
        Set(value As Integer)
            _KategorieID = value
            OnPropertyChanged("KategorieID")
        End Set
    End Property

    Private _Kategorie As String = String.Empty
    ''' <summary>
    ''' Category
    ''' </summary>
    Public Property Kategorie() As String
        Get
            Return _Kategorie
        End Get
        Set(value As String)
            _Kategorie = value
            OnPropertyChanged("Kategorie")
        End Set
    End Property
#End Region


End Class
End Namespace
