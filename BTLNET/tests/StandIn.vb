Imports System.IO

''' <summary>
''' The stand-in server (stubs/server, built with the solution) run by this test run on 127.0.0.1
''' (web site on port 80, remoting on 8082, prices on 8081) and stopped when the tests of the
''' collection are done.
''' </summary>
Public Class StandInServer
    Implements IDisposable

    Private ReadOnly _process As Process

    Public Sub New()
        Dim exe As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "stubs", "server", "bin", "Debug", "StandInServer.exe"))
        Dim info As New ProcessStartInfo("mono", """" & exe & """") With {.UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        _process = Process.Start(info)
        Dim output As New Text.StringBuilder
        Dim line As String = _process.StandardOutput.ReadLine()
        While line IsNot Nothing AndAlso line <> "Ready"
            output.AppendLine(line)
            line = _process.StandardOutput.ReadLine()
        End While
        If line Is Nothing OrElse Not output.ToString().Contains("Broker: ") Then
            Dispose()
            Throw New Exception("The stand-in server did not start: " & output.ToString() & _process.StandardError.ReadToEnd())
        End If
        Call New Threading.Thread(Sub() _process.StandardOutput.ReadToEnd()) With {.IsBackground = True}.Start()
        Call New Threading.Thread(Sub() _process.StandardError.ReadToEnd()) With {.IsBackground = True}.Start()
    End Sub

    ''' <summary>The traders the tests made; each logs off before the server stops, so no server push starts work after it.</summary>
    Private Shared ReadOnly Traders As New List(Of IBridgeTrader)

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each bt As IBridgeTrader In Traders
            bt.Dispose()
        Next
        If Not _process.HasExited Then _process.Kill()
        _process.WaitForExit()
    End Sub

    ''' <summary>A bridge trader logged in at the stand-in as the program logs in.</summary>
    Public Shared Function Login(ByVal user As String, ByVal password As String) As IBridgeTrader
        Dim bt As IBridgeTrader = NewTrader()
        DirectCast(bt, CBridgeTrader).Li("http://127.0.0.1", "ProTrader.exe", "ProTrader", "", user, password, True)
        Return bt
    End Function

    Public Shared Function NewTrader() As IBridgeTrader
        Dim bt As IBridgeTrader = New CBridgeTrader(New MelneVio.CFXCalendar())
        bt.Timeout = 10000
        bt.TimeoutReports = 100
        Traders.Add(bt)
        Return bt
    End Function

    ''' <summary>The account, loaded (again) from the server's positions report.</summary>
    Public Shared Function Loaded(ByVal bt As IBridgeTrader, ByVal number As String) As IBTAccount
        Dim account As IBTAccount = bt.Accounts.GetAccount(number)
        Dim update As accountUpdateEventArgs = Nothing
        Dim handler As New AccountUpdateHandler(Sub(e) update = e)
        AddHandler account.Update, handler
        account.Reload()
        WaitFor(Function() update IsNot Nothing)
        RemoveHandler account.Update, handler
        Assert.Null(update.Exception)
        Return account
    End Function
End Class

<CollectionDefinition("StandIn")>
Public Class StandInCollection
    Implements ICollectionFixture(Of StandInServer)
End Class
