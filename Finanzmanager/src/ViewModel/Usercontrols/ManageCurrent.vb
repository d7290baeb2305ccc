' Two view models supply the regular expenditures and regular revenues for the manage-current
' screen, each reading its own shared collection in ProgramInfo. Each constructor subscribes to
' that collection's CollectionChanged so that every change re-raises RegularBookings for the
' binding. The getter checks the HideOldValues flag from ManageCurrentBase and returns either the
' shared collection itself or a freshly built list without expired entries.
Imports System.Collections.ObjectModel
Imports Finanzmanager.Model


Namespace Finanzmanager.ViewModel.Usercontrols

  Public Class ManageCurrentExp
    Inherits ManageCurrentBase

#Region "Properties"
    Public Sub New(ByVal Name As String)
      MyBase.New(Name)
      AddHandler ProgramInfo.RegularExpenditure.CollectionChanged, AddressOf RegularList_Changed
    End Sub

    Private Sub RegularList_Changed(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
      OnPropertyChanged("RegularBookings")
    End Sub

    Public Overrides ReadOnly Property RegularBookings As System.Collections.ObjectModel.ObservableCollection(Of RegularBooking)
      Get
        If MyBase.HideOldValues Then
          ' MyBase.HideOldValues reads the base flag, while this unqualified call goes to the
          ' Shadows function below. The filtered list is a new collection on every read, so adding
          ' to or removing from it does not change ProgramInfo.
          Return HideOldValues()
        Else
          Return ProgramInfo.RegularExpenditure
        End If
      End Get
    End Property

    Private Shadows Function HideOldValues() As ObservableCollection(Of RegularBooking)
      Dim List As New ObservableCollection(Of RegularBooking)()

      For Each R As RegularBooking In ProgramInfo.RegularExpenditure
        'Eintrag nur aufnehmen, wenn Enddatum >= Now oder Openend

        If R.IsIntervall Then
          ' Converting both sides through ToShortDateString drops the time of day, so a booking
          ' whose EndDate is today is still kept.
          If CDate(Now.ToShortDateString) <= CDate(R.EndDate.ToShortDateString) OrElse R.IsOpenEnd Then
            List.Add(R)
          End If

        Else
          ' Non-interval bookings keep their dates in one string joined by '#'. Parts that are not
          ' dates are skipped, and the booking is kept as soon as one date is today or later; Exit
          ' For stops it being added twice. IsOpenEnd is only checked after a valid date, so an
          ' entry with no parsable date, such as an empty string, is dropped even when open-ended.
          Dim Liste() As String = R.IntervallDate.Split("#"c)

          For Each d As String In Liste
            If Not IsDate(d) Then Continue For
            If CDate(Now.ToShortDateString) <= CDate(d) OrElse R.IsOpenEnd Then
              List.Add(R)
              Exit For
            End If
          Next
        End If
      Next

      Return List
    End Function
#End Region


  End Class


  ''' <summary>
  ''' Same pattern as ManageCurrentExp, fed by ProgramInfo.RegularRevenue instead.
  ''' </summary>
  Public Class ManageCurrentRev
    Inherits ManageCurrentBase

#Region "Properties"
    Public Sub New(ByVal Name As String)
      MyBase.New(Name)
      AddHandler ProgramInfo.RegularRevenue.CollectionChanged, AddressOf LaufendesList_Changed
    End Sub

    Private Sub LaufendesList_Changed(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
      OnPropertyChanged("RegularBookings")
    End Sub

    Public Overrides ReadOnly Property RegularBookings As System.Collections.ObjectModel.ObservableCollection(Of RegularBooking)
      Get
        If MyBase.HideOldValues Then
          Return HideOldValues()
        Else
          Return ProgramInfo.RegularRevenue
        End If
      End Get
    End Property

    ''' <summary>
    ''' Filters in the same way as ManageCurrentExp.HideOldValues.
    ''' </summary>
    Private Shadows Function HideOldValues() As ObservableCollection(Of RegularBooking)
      Dim List As New ObservableCollection(Of RegularBooking)()

      For Each R As RegularBooking In ProgramInfo.RegularRevenue
        'Eintrag nur aufnehmen, wenn Enddatum >= Now oder Openend

        If R.IsIntervall Then
          If CDate(Now.ToShortDateString) <= CDate(R.EndDate.ToShortDateString) OrElse R.IsOpenEnd Then
            List.Add(R)
          End If

        Else
          Dim Liste() As String = R.IntervallDate.Split("#"c)

          For Each d As String In Liste
            If Not IsDate(d) Then Continue For
            If CDate(Now.ToShortDateString) <= CDate(d) OrElse R.IsOpenEnd Then
              List.Add(R)
              Exit For
            End If
          Next
        End If
      Next

      Return List
    End Function

#End Region


  End Class

End Namespace
