''' <summary>
''' Importance of a log entry, lowest first. Names that callers use for the same level share its
''' value.
''' </summary>
Public Enum LogLevel
    Debug = 0
    Level1 = 1
    Info = 2
    Normal = 2
    Important = 3
    HIGH = 3
    Exception = 4
    [Error] = 5
    LOGLEVEL_ERROR = 5
End Enum

''' <summary>Log codes; the logger's callers import it and use none of its members yet.</summary>
Public NotInheritable Class LogCodes
    Private Sub New()
    End Sub
End Class

''' <summary>Makes the statistics objects that schedulers and clients time their work with.</summary>
Public Class StatFactory
    Public Function Create() As Benchmarker
        Return New Benchmarker()
    End Function
End Class
