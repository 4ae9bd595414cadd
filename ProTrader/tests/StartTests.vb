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

''' <summary>Tests that log in and work the main window against the stand-in server.</summary>
Public MustInherit Class MainWindowTests
    Implements IClassFixture(Of StandInServer), IDisposable

    Public Sub New()
        ' As the program's start has it: the broker link's page requests are not handed to a window's context.
        Windows.Forms.WindowsFormsSynchronizationContext.AutoInstall = False
        ProgramMain.Strings = New ProTrader.Strings.PTStrings("en")
        ProgramMain.ptApplication = Nothing
    End Sub

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        If ProgramMain.mainForm IsNot Nothing AndAlso Not ProgramMain.mainForm.IsDisposed Then ProgramMain.mainForm.Close()
    End Sub

    Protected Shared Sub LogIn(ByVal user As String, ByVal password As String)
        ProgramMain.Login(user, password)
        ProgramMain.OpenMainWindow()
        ProgramMain.mainForm.Show()
    End Sub

    ''' <summary>Clicks the main window's menu item of that text.</summary>
    Protected Shared Sub Menu(ByVal text As String)
        For Each menu As Windows.Forms.ToolStripMenuItem In ProgramMain.mainForm.MainMenuStrip.Items
            For Each item As Windows.Forms.ToolStripItem In menu.DropDownItems
                If item.Text = text Then
                    item.PerformClick()
                    Exit Sub
                End If
            Next
        Next
        Throw New InvalidOperationException("no menu item " & text)
    End Sub

    ''' <summary>Runs the windows' messages until the condition holds (at most 20 s).</summary>
    Protected Shared Sub WaitUntil(ByVal condition As Func(Of Boolean))
        Dim deadline As Date = Date.UtcNow.AddSeconds(20)
        Do Until condition()
            Assert.True(Date.UtcNow < deadline, "timed out")
            Windows.Forms.Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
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
