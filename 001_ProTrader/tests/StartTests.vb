Imports System.IO
Imports ProgramMain = ProTrader.Main.Main

''' <summary>
''' Runs the stand-in broker server (stubs/server, on 127.0.0.1:80 as the program's settings name
''' it) while the tests run.
''' </summary>
Public Class StandInServer
    Implements IDisposable

    Private ReadOnly mProcess As Process

    Public Sub New()
        Dim folder As New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory)
        Do Until File.Exists(Path.Combine(folder.FullName, "stubs", "server", "bin", "Debug", "StandInServer.exe"))
            folder = folder.Parent
        Loop
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(folder.FullName, "stubs", "server", "bin", "Debug", "StandInServer.exe") & """") With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        mProcess = Process.Start(info)
        Do
            Dim line As String = mProcess.StandardOutput.ReadLine()
            If line Is Nothing Then Throw New InvalidOperationException("The stand-in server stopped before it was ready.")
            If line.StartsWith("Ready") Then Exit Do
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mProcess.Kill()
        mProcess.WaitForExit()
    End Sub
End Class

Public Class StartTests
    Implements IClassFixture(Of StandInServer)

    Shared Sub New()
        ProgramMain.Initialize()
    End Sub

    Public Sub New()
        ProgramMain.ptApplication = Nothing
    End Sub

    <Fact>
    Public Sub Login_OpensTheMainWindowTitledWithTheSite_ClosingItLogsOff()
        ProgramMain.Login("trader", "trader1")
        ProgramMain.OpenMainWindow()
        Dim session As String = ProgramMain.ptApplication.SessionID

        Assert.Equal("Stand-in Broker", ProgramMain.mainForm.Text)
        Assert.True(ProgramMain.ptApplication.running)

        ProgramMain.mainForm.Show()
        ProgramMain.mainForm.Close()

        Assert.False(ProgramMain.ptApplication.running)
        ' The session ended on the server: logging in again with it is refused.
        Dim again As New BTLNET.CBridgeTrader(New MelneVio.CFXCalendar())
        Assert.ThrowsAny(Of Exception)(Sub() again.Li("http://127.0.0.1", ProgramMain.AppName, "PT", session, "", "", False))
    End Sub

    <Fact>
    Public Sub Login_WrongPassword_FailsWithTheServersError()
        Dim refused As Exception = Assert.ThrowsAny(Of Exception)(Sub() ProgramMain.Login("trader", "wrong"))

        Assert.False(String.IsNullOrEmpty(refused.Message))
        Assert.Null(ProgramMain.ptApplication)
    End Sub
End Class
