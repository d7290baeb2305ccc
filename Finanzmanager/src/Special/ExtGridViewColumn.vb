' Gives GridViewColumn a Tag dependency property that binds two-way by default and starts as
' False. Each change copies the column's current value into a Shared field, so that field holds
' whichever column's Tag changed last.
Imports System.Windows
Imports System.Windows.Controls

Namespace Finanzmanager.Special
    Public Class ExtGridViewColumn
        Inherits GridViewColumn

        Private Shared _Tag

        Property Tag As Object
            Get
                Return Me.GetValue(TagProperty)
            End Get
            Set(value As Object)
                Me.SetValue(TagProperty, value)
            End Set
        End Property

        Public Shared ReadOnly TagProperty As DependencyProperty = DependencyProperty.Register("Tag", GetType(Object), GetType(ExtGridViewColumn), New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.Journal + FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, New PropertyChangedCallback(AddressOf TagChanged)))

        Public Shared Sub TagChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
            _Tag = CType(d, ExtGridViewColumn).Tag


        End Sub
    End Class
End Namespace
