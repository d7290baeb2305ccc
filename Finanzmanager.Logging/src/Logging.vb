''' <summary>
''' Writes timestamped, level-tagged lines to a log file whose path may contain environment
''' variables, optionally dropping the oldest lines once the file exceeds a size in megabytes.
''' Logger is the public entry point: it builds a category from the caller or a fixed word, then
''' hands LogWriter the message and, for an exception, the message and stack trace of each exception
''' in its inner chain. LogWriter filters by the configured level and splits multi-line text. For
''' each output line it reopens the file, reads it whole, truncates it and writes everything back
''' with the new line appended. No stream stays open between writes, so disposal only marks the
''' objects as disposed.
''' </summary>
Public Class Logger
  Implements System.IDisposable

  Private _LogWriter As LogWriter

  Private _LogFilePath As String = String.Empty
  Public ReadOnly Property LogFilePath As String
    Get
      Return _LogFilePath
    End Get
  End Property

  Private _LogLevel As ELogLevel
  Public ReadOnly Property LogLevel As ELogLevel
    Get
      Return _LogLevel
    End Get
  End Property

  ''' <summary>
  ''' Lower values are more severe: a message is written only when the configured level is at least
  ''' its own, so iError passes at every setting and iDebug only at iDebug.
  ''' </summary>
  Public Enum ELogLevel
    iError = 0
    iWarning = 1
    iNormal = 2
    iDebug = 3
    ' Names the callers use for the same levels.
    Fehler = iError
    Debug = iDebug
  End Enum

  ''' <summary>
  ''' Initializes logging 
  ''' </summary>
  ''' <param name="Level">Log-Level</param>
  ''' <param name="MaxFileSize">If value greater than 0, the logfile size (in MB) will be checked on every LogWrite. In case the
  ''' logfile is greater than MaxFileSize, the oldest lines will be deleted.</param>
  ''' <param name="File">Filepath to log</param>
  Public Sub New(ByVal Level As ELogLevel, ByVal MaxFileSize As String, ByVal File As String)
    ' Environment variables such as %TEMP% are expanded, so LogFilePath holds the real path used
    ' by the writer.
    If String.IsNullOrEmpty(File) Then
      Throw New System.ArgumentException("File is empty")
    Else
      Me._LogFilePath = System.Environment.ExpandEnvironmentVariables(File)
    End If

    ' Non-numeric text gives 0, which turns trimming off; numeric text goes through CInt, so a
    ' fraction is rounded to whole megabytes.
    _LogWriter = New LogWriter(Me.LogFilePath, Level, If(IsNumeric(MaxFileSize), CInt(MaxFileSize), 0))
    _LogLevel = Level

  End Sub

  Public Overloads Sub WriteLog(ByVal Message As String, ByVal Exc As System.Exception, ByVal ExceptionClass As Object,
                                Optional MessageLevel As ELogLevel = ELogLevel.iError)

    ' For example, an object of type Importer passed from a method Run gives the category
    ' Importer|Run.
    If Not IsNothing(ExceptionClass) Then
      ' The frame one above this method gives the caller's method name for the category.
      Me._LogWriter.WriteLine(Message, MessageLevel, ExceptionClass.GetType.Name & "|" & New System.Diagnostics.StackFrame(1).GetMethod.Name)
    Else
      Me._LogWriter.WriteLine(Message, MessageLevel, "No Class")
    End If
    ' The exception chain follows the message and is always logged at iError, whatever
    ' MessageLevel is.
    If Not IsNothing(Exc) Then
      Me.WriteException(Exc)
    End If
  End Sub

  ''' <summary>
  ''' Uses the fixed category Notice and defaults to iNormal, so these entries are dropped when the
  ''' logger is configured at iError or iWarning.
  ''' </summary>
  Public Overloads Sub WriteLog(ByVal Message As String, Optional MessageLevel As ELogLevel = ELogLevel.iNormal)
    Me._LogWriter.WriteLine(Message, MessageLevel, "Notice")
  End Sub

  Private Sub WriteException(ByVal Exc As System.Exception)
    'This sub is called recursivly to log Exc.InnerExceptions 
    If IsNothing(Exc) Then Return

    ' An exception with a blank message writes nothing, not even its stack trace, but its inner
    ' exceptions are still visited.
    If Not String.IsNullOrWhiteSpace(Exc.Message) Then
      Me._LogWriter.WriteLine("Message: " & Exc.Message, ELogLevel.iError)
      If Not IsNothing(Exc.StackTrace) Then
        Me._LogWriter.WriteLine("StackTrace: " & Exc.StackTrace, ELogLevel.iError)
      End If
    End If

    If Not IsNothing(Exc.InnerException) Then
      Me.WriteException(Exc.InnerException)
    End If
  End Sub


  Private disposedValue As Boolean

  ' IDisposable
  Protected Overridable Sub Dispose(ByVal disposing As Boolean)
    If Not Me.disposedValue Then
      If Not IsNothing(Me._LogWriter) Then
        Me._LogWriter.Dispose()
      End If
    End If
    Me.disposedValue = True
  End Sub

  Public Sub Dispose() Implements System.IDisposable.Dispose
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub

End Class

Friend Class LogWriter
  Implements System.IDisposable

  Private _FileStream As IO.FileStream
  Private _StreamWriter As IO.StreamWriter

  Private _ToWriteLogLevel As Logger.ELogLevel = Logger.ELogLevel.iNormal
  Private _FileContent As New System.Text.StringBuilder
  Private _MaxFileSize As Integer = 0
  Private _logFile As String = String.Empty

  Public Sub New(Logfile As String, LogLevel As Logger.ELogLevel, MaxFileSize As Integer)
    Try
      Me._logFile = Logfile
      Me._MaxFileSize = MaxFileSize
      Me._ToWriteLogLevel = LogLevel
    Catch ex As Exception
    End Try

  End Sub


  Public Sub WriteLine(Message As String, iLogLevel As Logger.ELogLevel)
    Me.WriteLine(Message, iLogLevel, String.Empty)
  End Sub

  Public Sub WriteLine(Message As String, iLogLevel As Logger.ELogLevel, Category As String)

    ' Null or empty messages produce no output.
    If String.IsNullOrEmpty(Message) Then Return

    Dim lineIndex As Integer = -1
    ' Splitting on CR alone turns the text a CR LF b into a and LF b; the leftover LF is stripped
    ' below.
    For Each singleMessage In Message.Split(CChar(ControlChars.Cr))
      lineIndex += 1
      If Me._ToWriteLogLevel >= iLogLevel Then
        'No TimeStamp if line not begin with a New Line
        If lineIndex > 0 Then
          ' Continuation lines get no level label and a blank timestamp of equal width, so they
          ' line up under the first line's text.
          singleMessage = singleMessage.Replace(ControlChars.Cr, "").Replace(ControlChars.Lf, "")
          Me.WriteLineToFile(String.Format("           {0}  {1}", Category, singleMessage), , NoTimestamp:=True)
        Else
          singleMessage = singleMessage.Replace(ControlChars.Cr, "").Replace(ControlChars.Lf, "")
          ' A level outside the four named values matches no case, so its first line is skipped
          ' while continuation lines are still written.
          Select Case iLogLevel
            Case Logger.ELogLevel.iNormal
              Me.WriteLineToFile(String.Format("           {0}  {1}", Category, singleMessage))
            Case Logger.ELogLevel.iWarning
              Me.WriteLineToFile(String.Format("  WARNING  {0}  {1}", Category, singleMessage))
            Case Logger.ELogLevel.iError
              Me.WriteLineToFile(String.Format("  ERROR    {0}  {1}", Category, singleMessage))
            Case Logger.ELogLevel.iDebug
              Me.WriteLineToFile(String.Format("  DEBUG    {0}  {1}", Category, singleMessage))
          End Select
        End If

      End If
    Next
  End Sub

  Private Sub WriteLineToFile(ByVal Line As String, Optional ShortTimestamp As Boolean = False, Optional NoTimestamp As Boolean = False)
    Try
      ' The file is opened anew for each line and closed at the end; FileShare.Read lets others
      ' read it meanwhile but not write to it.
      Me._FileStream = New IO.FileStream(Me._logFile, IO.FileMode.OpenOrCreate, IO.FileAccess.ReadWrite, IO.FileShare.Read)
      Me._StreamWriter = New IO.StreamWriter(Me._FileStream, System.Text.Encoding.Default)
      Me._FileStream.Seek(0, IO.SeekOrigin.Begin)

      With Me._FileStream
        If IO.File.Exists(Me._FileStream.Name) Then

          'If file too large, skip as many of the oldest lines as the new entry has
          Dim AddLines As Integer = 0
          If Me._MaxFileSize > 0 AndAlso Me.IsFileGreaterThan(Me._FileStream.Name, Me._MaxFileSize) Then
            ' WriteLine has already removed CR from every line, so this count is 1: over the
            ' limit, each write drops one old line and adds one.
            AddLines = Line.Split(CChar(ControlChars.Cr)).Count
          End If

          Dim sr As New IO.StreamReader(Me._FileStream, System.Text.Encoding.Default)
          Me._FileContent.Clear()

          While Not sr.EndOfStream
            Dim rLine As String = sr.ReadLine
            ' Empty lines are never copied back, so blank lines vanish on the next write; skipped
            ' lines are counted whether empty or not.
            If Not String.IsNullOrEmpty(rLine) AndAlso AddLines <= 0 Then
              Me._FileContent.AppendLine(rLine)
            End If
            If AddLines > 0 Then
              AddLines -= 1
            End If
          End While
        End If

        'Anfang der Datei
        .SetLength(0)

        'Datum schreiben
        Dim TimeStamp As String
        TimeStamp = Me.GetTimeStamp(ShortTimestamp)

        If NoTimestamp Then
          ' The pattern matches every character, turning the 23-character full timestamp into 23
          ' spaces.
          TimeStamp = System.Text.RegularExpressions.Regex.Replace(TimeStamp, ".", " ")
        End If

        Dim LineWithTimeStamp As String = String.Format("{0}  {1}", TimeStamp, Line)
        Me._FileContent.AppendLine(LineWithTimeStamp)
        ' After truncation the whole buffered file is written back, so each line costs a full read
        ' and rewrite of the log.
        Me._StreamWriter.Write(Me._FileContent.ToString)
        Me._StreamWriter.Flush()

        Me._StreamWriter.Close()
        Me._FileStream.Close()
      End With
    Catch ex As Exception
      ' Any failure while opening, reading or writing is swallowed and that line is not logged.
      Try
        If Not IsNothing(Me._FileStream) Then Me._FileStream.Dispose()
      Catch
      End Try
    End Try
  End Sub

  Private Function GetTimeStamp() As String
    Return Me.GetTimeStamp(Date.Now)
  End Function

  Private Function GetTimeStamp(ConvertToShortTime As Boolean) As String
    Return GetTimeStamp(Date.Now, ConvertToShortTime)
  End Function

  Private Function GetTimeStamp(DateToConvert As Date) As String
    Return GetTimeStamp(DateToConvert, False)
  End Function

  Private Function GetTimeStamp(DateToConvert As Date, ConvertToShortTime As Boolean) As String
    If ConvertToShortTime Then
      Return Format(DateToConvert, "HH:mm:ss")
    Else
      Return Format(DateToConvert, "yyyy-MM-dd HH:mm:ss:fff")
    End If
  End Function

  Private Function IsFileGreaterThan(ByVal Logfile As String, MaxFileSize As Integer) As Boolean
    If Not IO.File.Exists(Logfile) Then Return False
    Dim fInfo As New System.IO.FileInfo(Logfile)
    ' With a limit of 5, a file of 5,243,000 bytes rounds to 5.0001 MB and triggers trimming,
    ' while 5,242,930 bytes rounds to 5.0000 and does not.
    Dim fileSizeInMB As Double = Math.Round(fInfo.Length / 1024 / 1024, 4)
    If fileSizeInMB > MaxFileSize Then Return True
    Return False
  End Function

  'IDisposable
  Private disposedValue As Boolean

  ' IDisposable
  Protected Overridable Sub Dispose(ByVal disposing As Boolean)
    ' No stream is held between writes, so there is nothing to release and only the flag is set.
    If Not Me.disposedValue Then
    End If

    Me.disposedValue = True
  End Sub

  Public Sub Dispose() Implements System.IDisposable.Dispose
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub

End Class
