Imports PTModels.Marketings


Namespace Base
Public Class PTUpdateRoute
    Inherits PTServerPoller

    Sub New(ByVal app As PTApplication)
        MyBase.New(app)
    End Sub

    Public Function GetQueryString(ByVal lpID As Integer, ByVal dealer_enabled As Integer) As String
        Dim oInet As New PTInternet
        Dim url As String = mApplication.ApplicationURL & "/servlets/ProTraderUpdateRoute" & "?sessID=" & mApplication.SessionID.ToString & "&lp_id=" & lpID.ToString & "&dealer_enabled=" & dealer_enabled.ToString
        Return "<PTXmlUpdateRoute>" & oInet.GetURLAsString(url, mTimeOutInSec, True) & "</PTXmlUpdateRoute>"
    End Function

    Protected Function GetQueryResults(ByVal lpID As Integer, ByVal active As Integer) As ArrayList
        Dim res As String
        res = GetQueryString(lpID, active)
        Return Nothing
    End Function

    Protected Overrides Sub DoQueryAndRaiseEvent()

    End Sub

End Class
End Namespace
