Partial Public Class COrderOpenOptionMultileg

    ''' <summary>True while any leg still lacks an execution result.</summary>
    Friend Function HasLegWithoutResult() As Boolean
        For i As Integer = 0 To Count - 1
            If Item(i).ExecutionResult Is Nothing Then Return True
        Next
        Return False
    End Function

End Class
