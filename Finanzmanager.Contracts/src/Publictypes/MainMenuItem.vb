Option Strict On
Option Explicit On

Imports System.Windows

Namespace Finanzmanager.Contracts.Publictypes
    ''' <summary>
    ''' Used to create the Mainmenu
    ''' </summary>
    ''' <remarks>Use the XAML Syntax 'bind' to bind to evtl. existing properties of the targetform</remarks>
    Public Class MainMenuItem
        ''' <summary>
        ''' Every string starts empty and SubItems starts as an empty list, so HasSubitems works on
        ''' a new item.
        ''' </summary>
        Public Sub New()
            isToplevelItem = False
            Header = String.Empty
            Icon = String.Empty
            Name = String.Empty
            lngKey = String.Empty
            Tag = String.Empty
            SubItems = New List(Of MainMenuItem)
            Visibility = Visibility.Visible
            isCheckable = False
            isChecked = False
            isBlockable = False
            EnableBinding = False
            BindingSource = String.Empty
            BindingPath = String.Empty
            BindingProperty = String.Empty
        End Sub
        Public Property isToplevelItem As Boolean
        Public Property Header As String
        Public Property Icon As String
        Public Property Name As String
        Public Property lngKey As String
        Public Property Tag As String
        Public Property SubItems As List(Of MainMenuItem)
        ''' <summary>
        ''' Throws if SubItems has been set to Nothing; only the constructor guarantees a list.
        ''' </summary>
        Public ReadOnly Property HasSubitems As Boolean
            Get
                If SubItems.Count > 0 Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property
        ''' <summary>
        ''' Not set in the constructor, so a new item gets Separator, the enum's zero value.
        ''' </summary>
        Public Property Typ As ItemTyp
        Public Property Visibility As Visibility
        Public Property isCheckable As Boolean
        Public Property isChecked As Boolean
        Public Property isBlockable As Boolean

        ''' <summary>
        ''' Enables XAML binding of <see cref="BindingSource"/>, <see cref="BindingProperty"/> and <see cref="BindingPath"/>
        ''' </summary>
        ''' <returns>Gets or sets a boolean value, wheather databinding is enabled or not</returns>
        ''' <remarks>If this is true, all <b>other settings</b> have to be enabled otherwise unexpected behavior ca occur</remarks>
        Public Property EnableBinding As Boolean
        Public Property BindingSource As String
        Public Property BindingPath As String
        Public Property BindingProperty As String

        ''' <summary>
        ''' Separator is listed first and so is the default Typ; reordering changes what new items
        ''' are.
        ''' </summary>
        Public Enum ItemTyp
            Separator
            Normal
        End Enum
    End Class
End Namespace
