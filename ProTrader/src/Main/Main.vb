Imports BridgeTraderInterfaces

Namespace Main
''' <summary>
''' The program's start: the string table, the login (a plain dialog, or --user and --password on
''' the command line), the broker link to the server My.Settings.ServerAddress names, then the
''' workspace and the main window. Closing the main window logs off.
''' </summary>
Public Module Main

    ''' <summary>The name the program logs in to the server under.</summary>
    Public Const AppName As String = "ProTrader.exe"

    Public ptApplication As Base.PTApplication
    Public workspace As Global.ProTrader.Workspace.PTWorkspace
    Public mainForm As PTMainForm
    Public Strings As Global.ProTrader.Strings.PTStrings

    <STAThread>
    Public Sub Main(ByVal args As String())
        Initialize()
        System.Windows.Forms.Application.EnableVisualStyles()

        Dim user As String = Argument(args, "user")
        Dim password As String = Argument(args, "password")
        Dim loginError As String = Nothing
        If user IsNot Nothing AndAlso password IsNot Nothing Then
            Try
                Login(user, password)
            Catch ex As Exception
                loginError = ex.Message
            End Try
        End If
        If ptApplication Is Nothing Then
            Using dialog As New PTFormLogin(user, loginError)
                If dialog.ShowDialog() <> DialogResult.OK Then Exit Sub
            End Using
        End If

        OpenMainWindow()
        System.Windows.Forms.Application.Run(mainForm)
    End Sub

    ''' <summary>
    ''' Readies the program before its first window: the log (in the user's local application data)
    ''' and the string table. Windows get no synchronization context of their own: under Mono the
    ''' broker link's page requests hand their completion to the calling thread's context, so a
    ''' request made from a window (the login dialog, closing the main window) would wait out its
    ''' whole timeout. (BackgroundWorker events then come on a pool thread.)
    ''' </summary>
    Public Sub Initialize()
        WindowsFormsSynchronizationContext.AutoInstall = False
        Models.Application.ApplicationModel.Logger = New Utilities.PTLogger(IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "ProTrader", "ProTrader.log"))
        Strings = New Global.ProTrader.Strings.PTStrings(My.Settings.Language)
    End Sub

    ''' <summary>
    ''' Logs the user in to the server and creates ptApplication; a refused login throws with the
    ''' broker link's message and leaves nothing behind.
    ''' </summary>
    Public Sub Login(ByVal user As String, ByVal password As String)
        Dim bt As New BTLNET.CBridgeTrader(New MelneVio.CFXCalendar())
        bt.Logger = Models.Application.ApplicationModel.Logger.CreateLinkLog()
        Dim link As IBridgeTrader = bt
        link.Timeout = My.Settings.Timeout
        link.TimeoutReports = My.Settings.TimeoutReports
        Try
            bt.Li(My.Settings.ServerAddress, AppName, My.Settings.AppPrefix, "", user, password, True)
            ptApplication = New Base.PTApplication(bt)
        Catch
            link.Dispose()
            Throw
        End Try
    End Sub

    ''' <summary>Creates the workspace and the main window (titled with the site's name) and starts the prices.</summary>
    Public Sub OpenMainWindow()
        workspace = New Global.ProTrader.Workspace.PTWorkspace()
        mainForm = New PTMainForm()
        ptApplication.running = True
        ptApplication.StartPrices()
    End Sub

    ''' <summary>Logs off once, when the main window closes.</summary>
    Friend Sub LogOff()
        If ptApplication Is Nothing OrElse Not ptApplication.running Then Exit Sub
        ptApplication.LogOff()
    End Sub

    ''' <summary>The value after --name on the command line, or Nothing.</summary>
    Private Function Argument(ByVal args As String(), ByVal name As String) As String
        Dim i As Integer = Array.IndexOf(args, "--" & name)
        If i >= 0 AndAlso i + 1 < args.Length Then Return args(i + 1)
        Return Nothing
    End Function

End Module
End Namespace
