' Runs an update search on a background thread and reports its outcome through events, and walks a
' source directory tree to pair each file with a destination path under a target folder.
' UpdateCaller binds the Updater's SearchUpdate to a delegate, starts it with BeginInvoke, and
' collects the result in a callback that raises one outcome event unless the operation was flagged
' as aborted. FileSearcher recurses through folders with the Win32 find functions, creating each
' subfolder under the target as it descends. It fills two parallel lists, where entry i of one is
' a source path and entry i of the other is its destination.
Option Strict On
Imports System.IO

Imports System.Runtime.InteropServices

Public Class UpdateCaller

    Public Event NoUpdateFound()

    Public Event UpdateFound()

    Public Event ServerError()

    Public Event AbortOperation()

    ''' <summary>
    ''' Matches SearchUpdate's signature so the search can be bound to it and run with
    ''' BeginInvoke/EndInvoke.
    ''' </summary>
    Private Delegate Function SearchUpdateTask() As Updater.SearchResult
    Private _UPD As Updater
    Private _UPDTask As SearchUpdateTask
    ''' <summary>
    ''' Checked in the callback, so once set, a finished or failed search raises no outcome event.
    ''' </summary>
    Private _Aborted As Boolean
    Private _SaveAsDialog As Boolean


    Public Sub New(ByVal UpdaterCLS As Updater, Optional ByVal saveasdialog As Boolean = False)
        _UPD = UpdaterCLS
        _SaveAsDialog = saveasdialog
    End Sub

    ''' <summary>
    ''' Delay is set before the search starts. The delegate is kept in a field so the callback can
    ''' call EndInvoke on the same instance.
    ''' </summary>
    Public Sub Check4UpdateAsync(ByVal delay As Integer)
        _UPD.Delay = delay
        _UPDTask = AddressOf _UPD.SearchUpdate
        _UPDTask.BeginInvoke(AddressOf UpdateAvailableCallback, Nothing)
    End Sub


    Public Property Abort_Operation() As Boolean

        Get
            Return _Aborted
        End Get
        Set(ByVal value As Boolean)
            _Aborted = value
        End Set
    End Property


    ''' <summary>
    ''' Runs on a thread-pool thread, so handlers of these events run there too, not on the thread
    ''' that started the search.
    ''' </summary>
    Private Sub UpdateAvailableCallback(ByVal ar As IAsyncResult)
        Dim Result As Updater.SearchResult
        Try

            ' EndInvoke rethrows any exception from the search, so a failed search ends in the
            ' Catch and raises ServerError unless the operation was aborted.
            Result = _UPDTask.EndInvoke(ar)
        Catch
            If Not Abort_Operation Then RaiseEvent ServerError()
            Return
        End Try
        If Not Abort_Operation Then
            ' Any result other than Yes or No is reported as ServerError.
            If Result = Updater.SearchResult.Yes Then

                RaiseEvent UpdateFound()
            ElseIf Result = Updater.SearchResult.No Then
                RaiseEvent NoUpdateFound()

            Else

                RaiseEvent ServerError()

            End If
        End If
    End Sub


End Class


Public Class FileSearcher

    ''' <summary>
    ''' Field order and sizes follow the Win32 WIN32_FIND_DATA layout. Sequential layout keeps that
    ''' order, because FindFirstFile writes into this memory directly.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> _
    Private Structure WIN32_FIND_DATA
        Public sfileAttributes As Integer
        Public creationTime_lowDateTime As Integer
        Public creationTime_highDateTime As Integer
        Public lastAccessTime_lowDateTime As Integer
        Public lastAccessTime_highDateTime As Integer
        Public lastWriteTime_lowDateTime As Integer
        Public lastWriteTime_highDateTime As Integer
        Public nFileSizeHigh As Integer
        Public nFileSizeLow As Integer
        Public dwReserved0 As Integer
        Public dwReserved1 As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)> _
        Public fileName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=14)> _
        Public alternateFileName As String
    End Structure
    Private Const MAX_PATH As Integer = 260
    Private Const INVALID_HANDLE_VALUE As Integer = -1
    Private Const FILE_ATTRIBUTE_DIRECTORY As Integer = &H10

    <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Auto)> _
    Private Shared Function FindFirstFile( _
    ByVal lpFileName As String, _
    ByRef lpFindData As WIN32_FIND_DATA) _
        As IntPtr
    End Function


    <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Auto)> _
        Private Shared Function FindNextFile( _
    ByVal hFindFile As IntPtr, _
    ByRef lpFindData As WIN32_FIND_DATA) _
        As IntPtr
    End Function

    <DllImport("kernel32.dll", SetLastError:=True)> _
Private Shared Function FindClose( _
        ByVal hFindFile As IntPtr) _
        As Boolean

    End Function

    ''' <summary>
    ''' Root of the destination tree; every destination path and created folder is combined under
    ''' it.
    ''' </summary>
    Private _ProgrammOrdner As String
    Private _DateiArray As New ArrayList
    ''' <summary>
    ''' Relative subpath of the folder currently being scanned, empty at the top level. It is used
    ''' to build destination paths.
    ''' </summary>
    Private _ZielFolder As String
    Private _Url As String
    ''' <summary>
    ''' Filled together with _filesNach, one entry each per matched file. Neither list is cleared,
    ''' so calling StartSearch again appends duplicates.
    ''' </summary>
    Private _filesVon As New List(Of String)
    Private _filesNach As New List(Of String)
    Private _folder As New List(Of String)

    Sub New(ByVal Zielverzeichnis As String, ByVal Url As String)
        ProgrammOrdner = Zielverzeichnis
        _Url = Url
    End Sub

    Private Property ProgrammOrdner() As String
        Get
            Return _ProgrammOrdner
        End Get
        Set(ByVal value As String)
            _ProgrammOrdner = value
        End Set
    End Property

    Public ReadOnly Property FilesToCopyFrom() As List(Of String)
        Get
            Return _filesVon
        End Get
    End Property
    Public ReadOnly Property FilesToCopyTo() As List(Of String)
        Get
            Return _filesNach
        End Get
    End Property


    Public Sub StartSearch()

        FindAllFiles(_Url, "*.*")


    End Sub


    Private Sub FindAllFiles( _
        ByVal folder As String, _
    ByVal pattern As String)


        Dim findHandle As IntPtr
        Dim data As New WIN32_FIND_DATA()


        ' The search always lists every entry; files are filtered against pattern later with Like.
        findHandle = FindFirstFile(Path.Combine(folder, "*.*"), data)

        ' An invalid handle, for example from a missing or unreadable folder, skips the folder and
        ' adds nothing.
        If (findHandle.ToInt32() <> INVALID_HANDLE_VALUE) Then


            ' Finally closes the find handle even if recursion or CreateDirectory throws.
            Try
                ' Do...Loop While handles the entry FindFirstFile already returned before asking
                ' FindNextFile for more; a zero return ends the loop.
                Do
                    If (data.sfileAttributes _
                        And FILE_ATTRIBUTE_DIRECTORY) _
                        = FILE_ATTRIBUTE_DIRECTORY Then

                        'dir found
                        If data.fileName <> "." And
                               data.fileName <> ".." Then

                            ' Saved and restored around the recursive call so later siblings get
                            ' the parent's subpath. Example: scanning source S with target T,
                            ' entering folder a sets the subpath to a, file a\b.txt pairs
                            ' S\a\b.txt with T\a\b.txt, then the subpath returns to empty.
                            Dim parentFolder As String = _ZielFolder
                            Dim subFolder As String = If(parentFolder = "", data.fileName, parentFolder & "\" & data.fileName)
                            If Not Directory.Exists(Path.Combine(ProgrammOrdner, subFolder)) Then
                                ' Folders are created on the way down, so empty source folders
                                ' also appear under the target.
                                Directory.CreateDirectory(Path.Combine(ProgrammOrdner, subFolder))
                            End If
                            _ZielFolder = subFolder
                            FindAllFiles(Path.Combine(folder, data.fileName), pattern)
                            _ZielFolder = parentFolder

                        End If
                    ElseIf data.fileName Like pattern Then
                        _filesVon.Add(Path.Combine(folder, data.fileName))
                        If _ZielFolder = "" Then
                            _filesNach.Add(Path.Combine(ProgrammOrdner, data.fileName))
                        Else
                            _filesNach.Add(Path.Combine(ProgrammOrdner, _ZielFolder & "\" & data.fileName))
                        End If

                    End If
                Loop While (FindNextFile(findHandle, data) <> IntPtr.Zero)
            Finally
                ' close the find handle
                FindClose(findHandle)
            End Try
        End If

    End Sub

End Class
