Imports System.IO
Imports System.Text

''' <summary>
''' Writes log entries, one line each ("time level text"), to a file. Entries below MinimumLevel
''' are skipped. A logger without a file writes nothing.
''' </summary>
Public Class GenericLogger
    Implements IDisposable

    Private ReadOnly _lock As New Object
    Private _writer As TextWriter
    Public Property MinimumLevel As LogLevel

    Public Sub New(ByVal filePath As String, Optional ByVal minimumLevel As LogLevel = LogLevel.Info)
        Me.MinimumLevel = minimumLevel
        If Not String.IsNullOrEmpty(filePath) Then
            Dim folder As String = Path.GetDirectoryName(Path.GetFullPath(filePath))
            Directory.CreateDirectory(folder)
            _writer = New StreamWriter(filePath, True, New UTF8Encoding(False)) With {.AutoFlush = True}
        End If
    End Sub

    Public Overridable Sub WriteEntry(ByVal text As String, ByVal level As LogLevel)
        If level < MinimumLevel Then Exit Sub
        Dim line As String = String.Format(Globalization.CultureInfo.InvariantCulture, "{0:yyyy-MM-dd HH:mm:ss.fff} {1} {2}", Date.UtcNow, level, text)
        SyncLock _lock
            If _writer IsNot Nothing Then _writer.WriteLine(line)
        End SyncLock
    End Sub

    Public Sub WriteExceptionEntry(ByVal text As String, ByVal ex As Exception, ByVal level As LogLevel)
        WriteEntry(text & If(ex Is Nothing, "", " " & ex.ToString()), level)
    End Sub

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        SyncLock _lock
            If _writer IsNot Nothing Then _writer.Dispose()
            _writer = Nothing
        End SyncLock
    End Sub
End Class

''' <summary>
''' A logger that callers on any thread share. SetState writes a state entry; with asQueue True it
''' is written later on a pool thread, so the caller does not wait for the file.
''' </summary>
Public Class ThreadLogger
    Inherits GenericLogger

    Private ReadOnly _pending As New Queue(Of KeyValuePair(Of String, LogLevel))
    Private _draining As Boolean

    Public Sub New(ByVal filePath As String, Optional ByVal minimumLevel As LogLevel = LogLevel.Info)
        MyBase.New(filePath, minimumLevel)
    End Sub

    Public Sub SetState(ByVal text As String, ByVal level As LogLevel, Optional ByVal asQueue As Boolean = False)
        If Not asQueue Then
            WriteEntry(text, level)
            Exit Sub
        End If
        SyncLock _pending
            _pending.Enqueue(New KeyValuePair(Of String, LogLevel)(text, level))
            If _draining Then Exit Sub
            _draining = True
        End SyncLock
        Threading.ThreadPool.QueueUserWorkItem(AddressOf Drain)
    End Sub

    Private Sub Drain(ByVal state As Object)
        Do
            Dim entry As KeyValuePair(Of String, LogLevel)
            SyncLock _pending
                If _pending.Count = 0 Then
                    _draining = False
                    Exit Sub
                End If
                entry = _pending.Dequeue()
            End SyncLock
            WriteEntry(entry.Key, entry.Value)
        Loop
    End Sub

    ''' <summary>Writes what is still queued, then closes the file.</summary>
    Public Overrides Sub Dispose()
        Drain(Nothing)
        MyBase.Dispose()
    End Sub
End Class
