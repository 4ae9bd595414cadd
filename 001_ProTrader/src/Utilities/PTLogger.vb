Imports EvtaTro.ProTrader.Model.Interfaces

Namespace Utilities
''' <summary>
''' The program's log: entries go, queued, to an ElsymLogger file. Without a file nothing is written.
''' </summary>
Public Class PTLogger

    Private ReadOnly mLog As ElsymLogger.ThreadLogger

    Public Sub New(ByVal filePath As String)
        mLog = New ElsymLogger.ThreadLogger(filePath, ElsymLogger.LogLevel.Debug)
    End Sub

    Public Sub WriteToLog(ByVal text As String, ByVal level As LoggerConstants.LogLevel)
        Dim elsymLevel As ElsymLogger.LogLevel
        Select Case level
            Case LoggerConstants.LogLevel.Debug
                elsymLevel = ElsymLogger.LogLevel.Debug
            Case LoggerConstants.LogLevel.ERROR
                elsymLevel = ElsymLogger.LogLevel.Error
            Case Else
                elsymLevel = ElsymLogger.LogLevel.Info
        End Select
        mLog.SetState(text, elsymLevel, True)
    End Sub

End Class
End Namespace
