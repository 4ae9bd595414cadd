Imports EvtaTro.ProTrader.Model.Interfaces

Namespace Utilities
''' <summary>
''' Error messages: ErrorMsg shows a message box (over its form, on that form's thread) and logs the
''' error; LogErrorMsg and DebugMsg only log. A message key is shown through the string table.
''' </summary>
Public Class PTMsgBox

    Private ReadOnly mOwner As Form

    Public Sub New(Optional ByVal owner As Form = Nothing)
        mOwner = owner
    End Sub

    Public Sub ErrorMsg(ByVal ex As Exception)
        Show(ex.Message, ex)
    End Sub

    Public Sub ErrorMsg(ByVal key As String)
        Show(Text(key), Nothing)
    End Sub

    Public Sub ErrorMsg(ByVal key As String, ByVal ex As Exception)
        Show(Text(key) & If(ex Is Nothing, "", vbCrLf & vbCrLf & ex.Message), ex)
    End Sub

    ''' <summary>The text of the key followed by extra, which already tells the details.</summary>
    Public Sub ErrorMsg(ByVal key As String, ByVal ex As Exception, ByVal extra As String)
        Show(Text(key) & extra, ex)
    End Sub

    Public Sub LogErrorMsg(ByVal ex As Exception)
        LogErrorMsg("", ex)
    End Sub

    Public Sub LogErrorMsg(ByVal text As String, ByVal ex As Exception)
        Models.Application.ApplicationModel.Logger.WriteToLog(text & " " & ex.ToString(), LoggerConstants.LogLevel.ERROR)
    End Sub

    Public Sub DebugMsg(ByVal ex As Exception, Optional ByVal text As String = "")
        Models.Application.ApplicationModel.Logger.WriteToLog(text & " " & ex.ToString(), LoggerConstants.LogLevel.Debug)
    End Sub

    Private Shared Function Text(ByVal key As String) As String
        Return If(Main.Main.Strings Is Nothing, key, Main.Main.Strings.GetValue(key))
    End Function

    Private Sub Show(ByVal message As String, ByVal ex As Exception)
        Models.Application.ApplicationModel.Logger.WriteToLog(message & If(ex Is Nothing, "", " " & ex.ToString()), LoggerConstants.LogLevel.ERROR)
        ShowBox(message)
    End Sub

    Private Sub ShowBox(ByVal message As String)
        If mOwner IsNot Nothing AndAlso mOwner.IsHandleCreated AndAlso mOwner.InvokeRequired Then
            mOwner.Invoke(New Action(Of String)(AddressOf ShowBox), message)
            Exit Sub
        End If
        Dim caption As String = If(Main.Main.ptApplication Is Nothing, "ProTrader", Main.Main.ptApplication.siteName)
        If mOwner IsNot Nothing AndAlso Not mOwner.IsDisposed Then
            MessageBox.Show(mOwner, message, caption, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Else
            MessageBox.Show(message, caption, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub

End Class
End Namespace
