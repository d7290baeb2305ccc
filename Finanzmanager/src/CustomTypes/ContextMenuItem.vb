' Describes one context-menu entry: a command fixed at construction, plus display data (name,
' header, tag, icon path) that can be set freely, from which an Image for the entry is built on
' demand. No property raises a change notification, so a binding does not see a value set after it
' has read it.
Imports System.Windows
Imports System.Windows.Controls

Namespace Finanzmanager.CustomTypes
''' <summary>
''' Kontextmenueinträge
''' </summary>
Public Class ContextMenuItem

    Private _Command As Input.ICommand
    Private _Name As String = String.Empty
    Private _Header As Object = Nothing
    Private _Tag As Object = Nothing
    Private _IconPath As String = String.Empty

    ''' <summary>
    ''' The command can be assigned only here; the Command property exposes it read-only.
    ''' </summary>
    Sub New(Command As Input.ICommand)
        _Command = Command
    End Sub

    Public ReadOnly Property Command As Input.ICommand
        Get
            Return _Command
        End Get
    End Property

    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
        End Set
    End Property

    Public Property Header As Object
        Get
            Return _Header
        End Get
        Set(ByVal value As Object)
            _Header = value
        End Set
    End Property

    Public Property Tag As Object
        Get
            Return _Tag
        End Get
        Set(ByVal value As Object)
            _Tag = value
        End Set
    End Property

    Public Property IconPath As String
        Get
            Return _IconPath
        End Get
        Set(ByVal value As String)
            _IconPath = value
        End Set
    End Property

    ''' <summary>
    ''' Builds a new Image and BitmapImage on every read, because a WPF element can have only one
    ''' visual parent. An empty or whitespace IconPath yields Nothing, and a path string that the
    ''' Uri constructor rejects throws.
    ''' </summary>
    Public ReadOnly Property Icon As Image
        Get

            If String.IsNullOrWhiteSpace(IconPath) Then
                Return Nothing
            End If

            Dim newImage As New Image()

            newImage.Source = New System.Windows.Media.Imaging.BitmapImage(New Uri(IconPath, UriKind.RelativeOrAbsolute))
            newImage.Stretch = Media.Stretch.None

            Return newImage
        End Get
    End Property
End Class
End Namespace
