' Holds translated UI texts in a two-level dictionary, keyed first by the owning control and then
' by the control name. GetValue reads with a fallback supplied by the caller, and SetValue creates
' any missing level on write. Replacing the whole Container raises PropertyChanged so listeners
' can refresh. SetValue edits the inner dictionaries in place and raises nothing.
Imports Contracts.Repository
Imports System.ComponentModel

Namespace Finanzmanager.Data.Repositories
    Public Class Language : Implements ILngRepository, INotifyPropertyChanged

#Region "Variablen"
        Public Event PropertyChanged(ByVal obj As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        Private _Container As New Dictionary(Of String, Dictionary(Of String, String))
#End Region

#Region "Properties"
        ''' <summary>
        ''' Returns DefaultContent when either the owner key or the control key is missing, so a
        ''' missing translation never throws. For example, GetValue("Main", "btnOk", "OK") returns
        ''' "OK" until an entry exists under Main and then btnOk.
        ''' </summary>
        Public Function GetValue(OwnerControl As String, ControlName As String, DefaultContent As String) As String Implements ILngRepository.GetValue
            If Me.Container.ContainsKey(OwnerControl) = True Then
                If Me.Container(OwnerControl).ContainsKey(ControlName) = True Then
                    Return Me.Container(OwnerControl).Item(ControlName)
                End If
            End If
            Return DefaultContent
        End Function

        Public Property Container As Dictionary(Of String, Dictionary(Of String, String)) Implements ILngRepository.Container
            Get
                Return _Container
            End Get
            Set(value As Dictionary(Of String, Dictionary(Of String, String)))
                ' There is no null check here. Assigning Nothing makes later GetValue and SetValue
                ' calls throw on ContainsKey.
                _Container = value
                OnPropertyChanged("Container")
            End Set
        End Property

#End Region

#Region "Methods"
        ''' <summary>
        ''' Overwrites the text when owner and control already exist. Otherwise it adds the missing
        ''' entry instead of throwing on a duplicate key.
        ''' </summary>
        Public Sub SetValue(OwnerControl As String, ControlName As String, Content As String) Implements ILngRepository.SetValue
            If Me.Container.ContainsKey(OwnerControl) Then
                If Me.Container(OwnerControl).ContainsKey(ControlName) = True Then
                    Me.Container.Item(OwnerControl).Item(ControlName) = Content
                Else
                    Me.Container(OwnerControl).Add(ControlName, Content)
                End If
            Else
                ' The inner dictionary is created first so that the following Add has a target.
                Me.Container.Add(OwnerControl, New Dictionary(Of String, String))
                Me.Container(OwnerControl).Add(ControlName, Content)
            End If

        End Sub


        Private Sub OnPropertyChanged(ByVal Name As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(Name))
        End Sub

#End Region

    End Class
End Namespace
