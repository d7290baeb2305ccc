' Keeps program information, settings and database info in memory, along with a loose key-value
' store of arbitrary objects. Each property starts as a fresh default instance, and its setter
' replaces that instance without notifying anyone. GetValue and SetValue go through the private
' StoredData property, so stored values live only as long as this object.
Imports Finanzmanager.PrivateTypes.Class

Namespace Finanzmanager.Data.Repositories
    Public Class Repository

#Region "Variables"
        Private _ProgrammInfos As New PrivateTypes.Class.ProgrammInfos
        Private _Settings As New PrivateTypes.Class.Settings
        Private _Datenbank As New DatenbankInfo
        Private _StoredData As New Dictionary(Of String, Object)
#End Region

#Region "Properties"
        Public Property ProgrammInfos As PrivateTypes.Class.ProgrammInfos
            Get
                Return _ProgrammInfos
            End Get
            Set(value As PrivateTypes.Class.ProgrammInfos)
                _ProgrammInfos = value
            End Set
        End Property


        Public Property Settings As PrivateTypes.Class.Settings
            Get
                Return _Settings
            End Get
            Set(value As PrivateTypes.Class.Settings)
                _Settings = value
            End Set
        End Property


        Public Property Datenbank As DatenbankInfo
            Get
                Return _Datenbank
            End Get
            Set(value As DatenbankInfo)
                _Datenbank = value
            End Set
        End Property


#End Region

#Region "Methods"

        ''' <summary>
        ''' Returns DefaultContent only for an unknown key. A key that was stored with Nothing
        ''' returns Nothing, not the default.
        ''' </summary>
        Public Function GetValue(Key As String, DefaultContent As Object) As Object
            If StoredData.ContainsKey(Key) Then Return StoredData(Key)
            Return DefaultContent
        End Function

        ''' <summary>
        ''' Assigns to an existing key instead of calling Add, which would throw on a duplicate.
        ''' Keys use the default comparer of the dictionary, so they are case-sensitive.
        ''' </summary>
        Public Sub SetValue(Key As String, Content As Object)
            If StoredData.ContainsKey(Key) Then
                StoredData(Key) = Content
            Else
                StoredData.Add(Key, Content)
            End If
        End Sub


        Private Property StoredData As Dictionary(Of String, Object)
            Get
                Return _StoredData
            End Get
            Set(value As Dictionary(Of String, Object))
                _StoredData = value
            End Set
        End Property

#End Region

    End Class
End Namespace
