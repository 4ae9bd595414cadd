Imports System.Text

''' <summary>
''' Times the steps of an operation: each Mark closes the step that ran since the previous mark and
''' books its duration under the new mark's tag.
''' </summary>
Public Class Benchmarker
    Private ReadOnly _watch As Stopwatch = Stopwatch.StartNew()
    Private _last As TimeSpan = TimeSpan.Zero
    Private ReadOnly _stats As New Dictionary(Of String, TagStat)

    Private Class TagStat
        Public Count As Integer
        Public Total As TimeSpan
    End Class

    Public Sub Mark(ByVal tag As String)
        SyncLock _stats
            Dim now As TimeSpan = _watch.Elapsed
            Dim stat As TagStat = Nothing
            If Not _stats.TryGetValue(tag, stat) Then
                stat = New TagStat()
                _stats.Add(tag, stat)
            End If
            stat.Count += 1
            stat.Total += now - _last
            _last = now
        End SyncLock
    End Sub

    ''' <summary>Each tag with its count and total milliseconds, in the order first marked.</summary>
    Public Function AllTagStats() As String
        Dim sb As New StringBuilder()
        SyncLock _stats
            For Each kv In _stats
                sb.AppendFormat(Globalization.CultureInfo.InvariantCulture, "{0}={1}/{2:0.###}ms; ", kv.Key, kv.Value.Count, kv.Value.Total.TotalMilliseconds)
            Next
        End SyncLock
        Return sb.ToString().TrimEnd()
    End Function
End Class
