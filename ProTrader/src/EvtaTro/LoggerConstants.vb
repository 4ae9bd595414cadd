Namespace Global.EvtaTro.ProTrader.Model.Interfaces
''' <summary>The levels the program's log entries are written at.</summary>
Public NotInheritable Class LoggerConstants

    Public Enum LogLevel
        Debug
        Info
        [ERROR]
    End Enum

    Private Sub New()
    End Sub

End Class
End Namespace
