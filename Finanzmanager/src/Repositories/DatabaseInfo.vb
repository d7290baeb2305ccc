' Holds the settings of one database file: its path, passwords, size limit, required version and a
' nested DatabaseInfos object, and builds a connection string from them. Folder, Size and
' CreatedOn are not stored; each read recomputes them from the file on disk at FullPath. Only the
' FullPath and DatabaseInfos setters raise PropertyChanged. Setting FullPath also announces the
' four properties derived from it, while Name, Password and the other plain properties change
' without notification. Provider and ProviderPassword are write-only and have to be set before
' Connection is read, because Connection just joins them with the path and password.
Imports System.ComponentModel
Imports System.IO

Namespace Finanzmanager.Repositories
    Public Class DatabaseInfo : Implements INotifyPropertyChanged, IDisposable
        ''' <summary>
        ''' These two pieces are written only through the write-only Provider and ProviderPassword
        ''' properties and read only by Connection.
        ''' </summary>
        Private _Provider As String = String.Empty
        Private _ProviderPassword As String = String.Empty
        Private _FullPath As String = String.Empty

        Private Sub OnPropertyChanged(ByVal PropertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
        End Sub

        Public Property FullPath() As String
            Get
                Return _FullPath
            End Get
            Set(ByVal value As String)
                _FullPath = value
                OnPropertyChanged("FullPath")
                ' Folder, Size, Connection and CreatedOn are derived from the path, so bindings to
                ' them are told to refresh along with FullPath.
                OnPropertyChanged("Folder")
                OnPropertyChanged("Size")
                OnPropertyChanged("Connection")
                OnPropertyChanged("CreatedOn")
            End Set
        End Property
        Public ReadOnly Property Folder() As String
            Get
                ' A blank path and a path whose file does not exist both give an empty string, so
                ' callers cannot tell the two cases apart.
                If String.IsNullOrWhiteSpace(FullPath) OrElse File.Exists(FullPath) = False Then
                    Return String.Empty
                Else
                    Dim fi As FileInfo = New FileInfo(FullPath)
                    Return fi.DirectoryName
                End If
            End Get
        End Property
        Private _Name As String = String.Empty
        Public Property Name() As String
            Get
                Return _Name
            End Get
            Set(ByVal value As String)
                _Name = value
            End Set
        End Property
        Private _Password As String = String.Empty
        Public Property Password() As String
            Get
                Return _Password
            End Get
            Set(ByVal value As String)
                _Password = value
            End Set
        End Property
        Private _LastBackup As String = String.Empty
        Public Property LastBackup() As String
            Get
                Return _LastBackup
            End Get
            Set(ByVal value As String)
                _LastBackup = value
            End Set
        End Property
        Public ReadOnly Property Size() As String
            Get
                ' fileSize stays 0 when there is no file, so Size then reads "0.000 MB" rather
                ' than an empty string.
                Dim fileSize As Double
                If String.IsNullOrWhiteSpace(FullPath) OrElse File.Exists(FullPath) = False Then

                Else
                    Dim fi As FileInfo = New FileInfo(FullPath)
                    ' Bytes are divided twice by 1024. For example, 1,572,864 bytes become 1.5 and
                    ' are shown as "1.500 MB", using the current culture's decimal separator.
                    fileSize = CDbl(fi.Length / 1024 / 1024)
                End If
                Return Format(fileSize, "0.000 MB")
            End Get
        End Property
        Private _MaxSize As Long
        Public Property MaxSize() As Long
            Get
                Return _MaxSize
            End Get
            Set(ByVal value As Long)
                _MaxSize = value
            End Set
        End Property
        Public ReadOnly Property Connection() As String
            Get
                ' The parts are joined in a fixed order (provider prefix, path, password prefix,
                ' password) with nothing added between them, so any separators must already be in
                ' the provider strings.
                Return _Provider & FullPath & _ProviderPassword & Password
            End Get
        End Property
        Private _MasterPW As String = String.Empty

        Public Property MasterPW() As String
            Get
                Return _MasterPW
            End Get
            Set(ByVal value As String)
                _MasterPW = value
            End Set
        End Property
        Private _AESPasswortString As String = String.Empty

        Public Property AESPasswortString() As String
            Get
                Return _AESPasswortString
            End Get
            Set(ByVal value As String)
                _AESPasswortString = value
            End Set
        End Property
        Private _MaxPWLenght As Integer

        Public Property MaxPWLenght() As Integer
            Get
                Return _MaxPWLenght
            End Get
            Set(ByVal value As Integer)
                _MaxPWLenght = value
            End Set
        End Property
        ''' <summary>
        ''' Set the Connection String
        ''' </summary>
        Public WriteOnly Property Provider() As String
            Set(ByVal value As String)
                _Provider = value
            End Set
        End Property
        ''' <summary>
        ''' Set the Connection String
        ''' </summary>
        Public WriteOnly Property ProviderPassword() As String
            Set(ByVal value As String)
                _ProviderPassword = value
            End Set
        End Property
        Private _DatabaseInfos As Contracts.Publictypes.Database.DatabaseInfo

        Public Property DatabaseInfos() As Contracts.Publictypes.Database.DatabaseInfo
            Get
                Return _DatabaseInfos
            End Get
            Set(ByVal value As Contracts.Publictypes.Database.DatabaseInfo)
                _DatabaseInfos = value
                OnPropertyChanged("DatabaseInfos")
            End Set
        End Property
        Private _RequiredDatabaseVersion As New Version(0, 0, 0, 0)

        Public Property RequiredDatabaseVersion() As Version
            Get
                Return _RequiredDatabaseVersion
            End Get
            Set(ByVal value As Version)
                _RequiredDatabaseVersion = value
            End Set
        End Property

        Public ReadOnly Property CreatedOn() As Date
            Get
                ' With no path or no file, the current time is returned, so CreatedOn gives a
                ' different value on each read until the file exists.
                If String.IsNullOrEmpty(FullPath) Then Return Now
                Dim FileI As New FileInfo(FullPath)
                If Not FileI.Exists Then
                    Return Now
                Else
                    Return FileI.CreationTime
                End If
            End Get
        End Property

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#Region "IDisposable Support"
        Private disposedValue As Boolean ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            ' No resources are held, so disposing only records the flag, and a repeated call does
            ' nothing more.
            If Not disposedValue Then
                If disposing Then

                End If

            End If
            disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class

End Namespace
