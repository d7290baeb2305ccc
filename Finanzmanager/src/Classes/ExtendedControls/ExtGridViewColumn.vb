' Adds three bindable properties to a GridView column: a Tag whose newest value is also copied
' into a shared field, a DataContext, and isVisible. isVisible hides the column by setting its
' width to 0 and restores a remembered width when the column is shown again.
#Region " Import "

Imports System.Windows.Controls

#End Region ' Import

#Region " ExtGridViewColumn "

Namespace Finanzmanager.Classes.ExtendedControls

    Public Class ExtGridViewColumn

        Inherits GridViewColumn


#Region " Constructor "

        Public Sub New()
        End Sub

#End Region ' Constructor

#Region " Property "

#Region " Tag "

        ''' <summary>
        ''' Shared by all columns, so it holds the Tag of whichever column changed last, not one
        ''' value per column.
        ''' </summary>
        Private Shared _Tag As Object

        ''' <summary>
        ''' The default is False even though the type is Object; two-way binding is the default.
        ''' </summary>
        Public Shared ReadOnly TagProperty As DependencyProperty = _
            DependencyProperty.Register("Tag", _
                GetType(Object), _
                GetType(ExtGridViewColumn), _
                New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault Or FrameworkPropertyMetadataOptions.Journal, AddressOf TagChanged))

        Public Property Tag() As Object
            Get
                Return GetValue(TagProperty)
            End Get
            Set(ByVal value As Object)
                SetValue(TagProperty, value)
            End Set
        End Property

        Public Shared Sub TagChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
            _Tag = DirectCast(d, ExtGridViewColumn).Tag
        End Sub

#End Region ' Tag

#Region " DataContext "

        ''' <summary>
        ''' GridViewColumn is not a FrameworkElement and has no DataContext of its own, so this
        ''' registers one to bind against.
        ''' </summary>
        Public Shared ReadOnly DataContextProperty As DependencyProperty = _
            DependencyProperty.Register("DataContext", _
                GetType(Object), _
                GetType(ExtGridViewColumn), _
                New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault Or FrameworkPropertyMetadataOptions.Journal, AddressOf DataContext_Changed))

        Public Property DataContext() As Object
            Get
                Return GetValue(DataContextProperty)
            End Get
            Set(ByVal value As Object)
                SetValue(DataContextProperty, value)
            End Set
        End Property

        Private Shared Sub DataContext_Changed(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
            ' The property already holds e.NewValue, and setting an equal value raises no further
            ' change, so this does not recurse.
            DirectCast(d, ExtGridViewColumn).DataContext = DirectCast(e.NewValue, Object)
        End Sub

#End Region ' DataContext

#Region " Visible "

        ''' <summary>
        ''' Defaults to True, so the callback first runs when the value becomes False.
        ''' </summary>
        Public Shared ReadOnly isVisibleDependencyProperty As DependencyProperty = DependencyProperty.Register("isVisible", GetType(Boolean), GetType(ExtGridViewColumn), New FrameworkPropertyMetadata(True, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault Or FrameworkPropertyMetadataOptions.Journal, AddressOf isVisible_Changed))

        ''' <summary>
        ''' Per column: the first nonzero width captured is the width this column gets back when shown.
        ''' </summary>
        Private _defaultWidth As Double = 0

        Private Shared Sub isVisible_Changed(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

            If Not IsNothing(d) Then
                Dim Column As ExtGridViewColumn = DirectCast(d, ExtGridViewColumn)

                ' The width is captured on the first change only. Example: a column 120 wide that
                ' is set hidden stores 120 and gets width 0; shown again, it gets 120 back. An
                ' auto width (NaN) is not 0, so it is captured as NaN and restores auto sizing.
                If Column._defaultWidth = 0 Then Column._defaultWidth = Column.Width

                If e.NewValue Then
                    Column.Width = Column._defaultWidth
                Else
                    Column.Width = 0
                End If

            End If

        End Sub

        Public Property isVisible() As Boolean
            Get

                Return GetValue(isVisibleDependencyProperty)

            End Get
            Set(ByVal value As Boolean)

                SetValue(isVisibleDependencyProperty, value)

            End Set
        End Property

#End Region ' Visible

#End Region ' Property

    End Class

End Namespace

#End Region ' ExtGridViewColumn
