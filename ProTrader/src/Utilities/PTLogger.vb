Imports EvtaTro.ProTrader.Model.Interfaces

Namespace Utilities
''' <summary>
''' The program's log, the broker link's entries included: entries go, queued, to an ElsymLogger
''' file. Without a file nothing is written.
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

    ''' <summary>
    ''' A log for a broker link (CBridgeTrader.Logger): its entries go to this log, and disposing it,
    ''' as the link does when it is disposed, leaves this log open.
    ''' </summary>
    Public Function CreateLinkLog() As ElsymLogger.ThreadLogger
        Return New LinkLog(mLog)
    End Function

    Private Class LinkLog
        Inherits ElsymLogger.ThreadLogger

        Private ReadOnly mTarget As ElsymLogger.ThreadLogger

        Public Sub New(ByVal target As ElsymLogger.ThreadLogger)
            MyBase.New(Nothing, ElsymLogger.LogLevel.Debug)
            mTarget = target
        End Sub

        Public Overrides Sub WriteEntry(ByVal text As String, ByVal level As ElsymLogger.LogLevel)
            mTarget.WriteEntry(text, level)
        End Sub
    End Class

End Class
End Namespace
