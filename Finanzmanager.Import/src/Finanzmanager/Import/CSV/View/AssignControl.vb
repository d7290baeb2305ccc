Imports System.Windows.Controls
Imports System.Windows.Data

Namespace Finanzmanager.Import.CSV.View
''' <summary>
''' One per CSV column in the configurator: the column name above a choice of the field
''' (CSVConfigurator.Columns) its values go to. NotProvided leaves the column unassigned.
''' </summary>
Public Class AssignControl
    Inherits UserControl

    Public ReadOnly Property ColumnName As String
    Public Property SelectedValue As CSVConfigurator.Columns = CSVConfigurator.Columns.NotProvided

    Public ReadOnly Property isAssigned As Boolean
        Get
            Return SelectedValue <> CSVConfigurator.Columns.NotProvided
        End Get
    End Property

    Public Sub New(ByVal ColumnName As String)
        _ColumnName = ColumnName

        ' Same width as the grid columns of the configurator, so each choice stands above its column.
        Dim lComboBox As New ComboBox With {.ItemsSource = [Enum].GetValues(GetType(CSVConfigurator.Columns))}
        lComboBox.SetBinding(ComboBox.SelectedItemProperty, New Binding("SelectedValue") With {.Source = Me, .Mode = BindingMode.TwoWay})
        Dim lPanel As New StackPanel With {.Width = 130}
        lPanel.Children.Add(New TextBlock With {.Text = ColumnName})
        lPanel.Children.Add(lComboBox)
        Content = lPanel
    End Sub
End Class
End Namespace
