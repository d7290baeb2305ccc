' Status bar view model that reports the backup text, size, path and name of the current database.
' Every getter resolves the Repository from the Unity container on each read instead of caching
' it, and returns a fixed default while no container has been injected. Because the values are
' computed, nothing raises change notifications on its own; callers invoke ReportUpdate so that
' bindings read them again.
Imports System.ComponentModel
Imports System.Windows.Media
Imports Microsoft.Practices.Unity
Imports Finanzmanager.Data
Imports Finanzmanager.Funktionen
Imports Finanzmanager.Contracts

Namespace Finanzmanager.ViewModel.Control
    Public Class Statusbalken : Implements INotifyPropertyChanged

#Region "Attributes"
        ''' <summary>
        ''' Filled in by Unity property injection after construction, so it is Nothing until the
        ''' object has been built up through the container.
        ''' </summary>
        <Dependency()> Public Property IUContainer As IUnityContainer
        Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        Private Sub OnPropertyChanged(ByVal Name As String)
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(Name))
        End Sub
#End Region

#Region "Properties"
        Private _BackupMessage As String = String.Empty
        Public Property BackupMessage() As String
            Get
                ' A non-blank message set by a caller takes precedence; an empty or
                ' whitespace-only one falls back to the database's last backup text.
                If Not (String.IsNullOrWhiteSpace(_BackupMessage)) Then
                    Return _BackupMessage
                End If
                Return If(Not (IsNothing(IUContainer)), IUContainer.Resolve(Of Data.Repositories.Repository).Datenbank.LastBackup, "")
            End Get
            Set(ByVal value As String)
                _BackupMessage = value
            End Set
        End Property
        Public Property MessageColor As SolidColorBrush = New SolidColorBrush(Colors.Black)
        Public ReadOnly Property DatabaseSize() As String
            Get
                Return If(Not (IsNothing(IUContainer)), IUContainer.Resolve(Of Data.Repositories.Repository).Datenbank.Größe, "0.0Kb")
            End Get
        End Property
        Public ReadOnly Property DatabasePath() As String
            Get
                Return If(Not (IsNothing(IUContainer)), IUContainer.Resolve(Of Data.Repositories.Repository).Datenbank.Pfad, "")
            End Get
        End Property
        Public ReadOnly Property DatabaseName() As String
            Get
                Return If(Not (IsNothing(IUContainer)), IUContainer.Resolve(Of Data.Repositories.Repository).Datenbank.Name, "")
            End Get
        End Property
#End Region

#Region "Functions"
        ''' <summary>
        ''' Setting BackupMessage does not notify by itself, so call this afterwards to make the
        ''' status bar show the new value.
        ''' </summary>
        Public Sub ReportUpdate()
            Me.OnPropertyChanged("BackupMessage")
            Me.OnPropertyChanged("MessageColor")
            Me.OnPropertyChanged("DatabaseSize")
            Me.OnPropertyChanged("DatabasePath")
            Me.OnPropertyChanged("DatabaseName")
        End Sub
#End Region

    End Class
End Namespace
