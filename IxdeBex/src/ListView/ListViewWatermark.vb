' Extends ListView with three dependency properties for its style to bind to: a watermark text, a
' header visibility and an item foreground. Each property's change callback raises PropertyChanged
' with the property's name, so the notification also fires for values set by bindings, styles or
' XAML, which bypass the CLR setters. The constructor merges the control's own style dictionary
' into its resources.
Imports System.Windows
Imports System.Windows.Controls
Imports System.ComponentModel
Imports System.Windows.Media

Namespace ListView
Public Class ListViewWatermark
    Inherits System.Windows.Controls.ListView
    Implements INotifyPropertyChanged

#Region "WatermarkText property"

    ''' <summary>
    ''' Registered under the name WatermarkText even though the field is named WatermarkProperty,
    ''' and bindings and XAML use the registered name. It defaults to an empty string and binds
    ''' two-way unless a binding says otherwise.
    ''' </summary>
    Public Shared ReadOnly WatermarkProperty As DependencyProperty = DependencyProperty.Register("WatermarkText", GetType(String),
        GetType(ListViewWatermark), New FrameworkPropertyMetadata(String.Empty, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault Or
                                                                   FrameworkPropertyMetadataOptions.Journal, New PropertyChangedCallback(AddressOf WatermarkText_Changed)))

    Public Shadows Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Private Sub OnPropertyChanged(Name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Name))
    End Sub

    ''' <summary>
    ''' Raises PropertyChanged once for every value change, whatever its source; the value itself
    ''' is left as it was set.
    ''' </summary>
    Private Shared Sub WatermarkText_Changed(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        DirectCast(d, ListViewWatermark).OnPropertyChanged("WatermarkText")
    End Sub

    Public Property WatermarkText As String
        Get
            Return GetValue(WatermarkProperty)
        End Get
        Set(value As String)
            SetValue(WatermarkProperty, value)
        End Set
    End Property
#End Region

#Region "ShowHeader property"
    ''' <summary>
    ''' Holds a Visibility rather than a Boolean, so it can feed a Visibility property without a
    ''' converter. It starts as Visible. Because the field is private, other code reaches the value
    ''' through the ShowHeader property.
    ''' </summary>
    Private Shared ReadOnly ShowHeaderProperty As DependencyProperty = DependencyProperty.Register("ShowHeader", GetType(Visibility),
                            GetType(ListViewWatermark), New FrameworkPropertyMetadata(Visibility.Visible, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault Or
                                       FrameworkPropertyMetadataOptions.Journal, New PropertyChangedCallback(AddressOf ShowHeader_Changed)))

    Private Shared Sub ShowHeader_Changed(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        DirectCast(d, ListViewWatermark).OnPropertyChanged("ShowHeader")
    End Sub

    Public Property ShowHeader As Visibility
        Get
            Return GetValue(ShowHeaderProperty)
        End Get
        Set(value As Visibility)
            SetValue(ShowHeaderProperty, value)
        End Set
    End Property
#End Region

#Region "ItemForeground DependecyProperty"
    ''' <summary>
    ''' One shared black brush serves as the default for every instance that has no ItemForeground
    ''' of its own.
    ''' </summary>
    Private Shared DefaultForeground As SolidColorBrush = New SolidColorBrush(Colors.Black)

    ''' <summary>
    ''' Typed as Object, so the property system accepts a value of any type here.
    ''' </summary>
    Private Shared ReadOnly ItemForegroundProperty As DependencyProperty = DependencyProperty.Register("ItemForeground", GetType(Object),
                           GetType(ListViewWatermark), New FrameworkPropertyMetadata(DefaultForeground, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault Or
                                      FrameworkPropertyMetadataOptions.Journal, New PropertyChangedCallback(AddressOf ItemForeground_Changed)))

    Private Shared Sub ItemForeground_Changed(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        DirectCast(d, ListViewWatermark).OnPropertyChanged("ItemForeground")
    End Sub

    Public Property ItemForeground As Object
        Get
            Return GetValue(ItemForegroundProperty)
        End Get
        Set(value As Object)
            SetValue(ItemForegroundProperty, value)
        End Set
    End Property
#End Region

    Public Sub New()
        ' Runs on every construction, so each instance loads its own ResourceDictionary from the
        ' component resource and can find the style's keys locally.
        Resources.MergedDictionaries.Add(New ResourceDictionary With {.Source = New Uri("/IxdeBex;component/Listview/ListViewWatermarkStyle.xaml", UriKind.RelativeOrAbsolute)})
    End Sub

End Class
End Namespace
