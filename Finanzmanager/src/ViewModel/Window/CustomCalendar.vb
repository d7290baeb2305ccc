' Keeps a calendar view model's picked date; each assignment stores the date and then sets the
' inherited CloseView flag to True.
Imports Finanzmanager.ViewModel.Base

Namespace Finanzmanager.ViewModel.Window
Public Class CustomCalendar
    Inherits Base.ViewModelBase

    Public Sub New(Name As String)
        MyBase.New(Name)
    End Sub

#Region "Property"

    ''' <summary>
    ''' Starts at the current date and time, taken when the instance is constructed.
    ''' </summary>
    Private _SelectedDate As Date = Now

    Public Property SelectedDate As Date
        Get
            Return _SelectedDate
        End Get
        Set(value As Date)
            _SelectedDate = value
            Me.CloseView = True
        End Set
    End Property

#End Region

End Class
End Namespace
