Imports System.Threading
Imports ElsymLogger

Namespace Global.SynchronizerNS

    ''' <summary>
    ''' Runs work items on the thread pool. Items queued with serialize True under the same key run
    ''' one after another, in the order queued; items under other keys, and items queued with
    ''' serialize False, run side by side. An exception thrown by a work item ends that item only.
    ''' After Dispose, items not yet started are dropped and new ones are ignored.
    ''' </summary>
    Public Class FxBThreadPoolScheduler
        Implements IDisposable

        Private Class WorkItem
            Public Name As String
            Public Callback As WaitCallback
            Public State As Object
        End Class

        Private ReadOnly _queues As New Dictionary(Of String, Queue(Of WorkItem))
        Private ReadOnly _stats As Benchmarker
        Private _disposed As Boolean

        Public ReadOnly Property Name As String
        Public ReadOnly Property Description As String

        Public Sub New(ByVal statFactory As StatFactory)
            Me.New("", "", statFactory)
        End Sub

        Public Sub New(ByVal name As String, ByVal description As String, ByVal statFactory As StatFactory)
            Me.Name = name
            Me.Description = description
            If statFactory IsNot Nothing Then _stats = statFactory.Create()
        End Sub

        Public Sub QueueUserWorkItem(ByVal callback As WaitCallback, ByVal state As Object, ByVal serialize As Boolean)
            QueueUserWorkItem(Name, "", callback, state, serialize)
        End Sub

        Public Sub QueueUserWorkItem(ByVal name As String, ByVal key As String, ByVal callback As WaitCallback, ByVal state As Object, ByVal serialize As Boolean)
            If callback Is Nothing Then Throw New ArgumentNullException("callback")
            Dim item As New WorkItem With {.Name = name, .Callback = callback, .State = state}
            SyncLock _queues
                If _disposed Then Exit Sub
                If Not serialize Then
                    ThreadPool.QueueUserWorkItem(Sub(s) Run(item))
                    Exit Sub
                End If
                If key Is Nothing Then key = ""
                Dim queue As Queue(Of WorkItem) = Nothing
                If _queues.TryGetValue(key, queue) Then
                    ' A drain for this key is running and will pick the item up.
                    queue.Enqueue(item)
                    Exit Sub
                End If
                queue = New Queue(Of WorkItem)
                queue.Enqueue(item)
                _queues.Add(key, queue)
            End SyncLock
            ThreadPool.QueueUserWorkItem(AddressOf Drain, key)
        End Sub

        Private Sub Drain(ByVal keyState As Object)
            Dim key As String = CStr(keyState)
            Do
                Dim item As WorkItem
                SyncLock _queues
                    Dim queue As Queue(Of WorkItem) = _queues(key)
                    If _disposed OrElse queue.Count = 0 Then
                        _queues.Remove(key)
                        Exit Sub
                    End If
                    item = queue.Dequeue()
                End SyncLock
                Run(item)
            Loop
        End Sub

        Private Sub Run(ByVal item As WorkItem)
            Try
                item.Callback(item.State)
            Catch ex As Exception
                If _stats IsNot Nothing Then _stats.Mark(item.Name & " failed")
                Exit Sub
            End Try
            If _stats IsNot Nothing Then _stats.Mark(item.Name)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            SyncLock _queues
                _disposed = True
                For Each queue As Queue(Of WorkItem) In _queues.Values
                    queue.Clear()
                Next
            End SyncLock
        End Sub
    End Class

End Namespace
