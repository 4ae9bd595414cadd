Namespace Base
Public Class PTMouseHook : Implements IDisposable

    Const mLEFT_DOWN As Integer = 1
    Const mLEFT_UP As Integer = 2

    Const mRIGHT_DOWN As Integer = 4
    Const mRIGHT_UP As Integer = 5

    Private mHook As PTWindowsHook
    Private mLeftDown, mRightDown, mXDown As Boolean

    Enum PTMouseEvents
        WM_NCMOUSEMOVE = &HA0
        ''' <summary>
        ''' The clientares or title bar area of the window is clicked and held down.
        ''' </summary>
        ''' <remarks>If the cursor is in a nonclient area
        ''' of the window when the left mouse button is
        ''' pressed, the system sends a set of
        ''' WM_NCMOUSEMOVE and WM_NCLBUTTONDOWN
        ''' messages to the window procedure for the window
        ''' that requires the message. For an inactive window,
        ''' the first mouse click anywhere in the title bar
        ''' activates the window and sends a WM_MOUSEACTIVATE
        '''  message to the parent window. If the window is then
        ''' activated the system sends a WM_LBUTTONDOWN
        ''' message to the window.</remarks>
        WM_NCLBUTTONDOWN = &HA1
        WM_NCLBUTTONUP = &HA2
        WM_NCLBUTTONDBLCLK = &HA3
        WM_NCRBUTTONDOWN = &HA4
        WM_NCRBUTTONUP = &HA5
        WM_NCRBUTTONDBLCLK = &HA6
        WM_NCMBUTTONDOWN = &HA7
        WM_NCMBUTTONUP = &HA8
        WM_NCMBUTTONDBLCLK = &HA9
        WM_NCXBUTTONDOWN = &HAB
        WM_NCXBUTTONUP = &HAC
        WM_NCXBUTTONDBLCLK = &HAD
        WM_MOUSEFIRST = &H200


        WM_MOUSEMOVE = &H200
        ''' <summary>
        ''' The client area of window is clicked and held down.
        ''' </summary>
        ''' <remarks>When the WM_LBUTTONDOWN message is posted by
        ''' GetMessage, TranslateMessage only allows
        ''' WM_MOUSEMOVE messages to precede
        ''' WM_LBUTTONDOWN messages. Therefore, with a
        ''' message filter, an application can safely ignore a
        ''' WM_MOUSEMOVE message when a WM_LBUTTONDOWN
        ''' message is present; division by zero errors do not
        ''' occur or do not occur as often, because
        ''' WM_LBUTTONDOWN messages are translated into
        ''' WM_LBUTTONDBLCLK messages only when the
        ''' SetClassLong function sets the CS_DBLCLKS class
        ''' style. The message must also precede
        ''' WM_LBUTTONDBLCLK message.s
        ''' The yPos and xPos bit masks are as follows:
        ''' 0x0000FFFF yPos
        ''' 0xFFFF0000 xPos
        ''' </remarks>
        WM_LBUTTONDOWN = &H201
        ''' <summary>
        ''' The release of the left mouse button over a window.
        ''' </summary>
        ''' <remarks>The system posts the WM_LBUTTONUP
        ''' message to the window procedure of the window
        ''' that captured the mouse</remarks>
        WM_LBUTTONUP = &H202
        ''' <summary>
        ''' The next click of the left mouse button after the
        ''' first click.
        ''' </summary>
        ''' <remarks>When a mouse button is clicked
        ''' twice within the time specified by the double click
        ''' time, the first click generates a WM_BUTTONDOWN
        ''' message. The second click generates a
        ''' WM_BUTTONDBLCLK message. If the window belongs
        ''' to a class registered with the CS_DBLCLKS style,
        ''' the WM_BUTTONDBLCLK message is generated
        ''' otherwise, the WM_BUTTONDOWN message is
        ''' generated. That is, successive clicks of the mouse
        ''' button appear as repeated WM_BUTTONDOWN
        ''' message unless the class is registered with the
        ''' CS_DBLCLKS style</remarks>
        WM_LBUTTONDBLCLK = &H203
        ''' <summary>
        ''' Sends this message when right mouse button is
        ''' pressed.
        ''' </summary>
        WM_RBUTTONDOWN = &H204
        ''' <summary>
        ''' Sends this message when right mouse button is
        ''' released.
        ''' </summary>
        WM_RBUTTONUP = &H205
        WM_RBUTTONDBLCLK = &H206
        WM_MBUTTONDOWN = &H207
        WM_MBUTTONUP = &H208
        WM_MBUTTONDBLCLK = &H209
        WM_MOUSEWHEEL = &H20A
        WM_XBUTTONDOWN = &H20B
        WM_XBUTTONUP = &H20C
        WM_XBUTTONDBLCLK = &H20D
        WM_MOUSELAST_GT_500 = &H20D
        WM_MOUSELAST_GT_400 = &H20A
        WM_MOUSELAST_LT_500 = &H209
    End Enum

    Public Sub New()

        mHook = New PTWindowsHook(PTWindowsHook.PTHookType.WH_MOUSE)
        AddHandler mHook.OnInvoked, AddressOf PTMouseHook_OnInvoke

    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        mHook.Dispose()
    End Sub

    Public Sub Reset()
        mLeftDown = False
        mRightDown = False
        mXDown = False
    End Sub

    Private Sub PTMouseHook_OnInvoke(ByVal type As PTWindowsHook.PTHookType, ByVal wParam As System.IntPtr, ByVal lParam As IntPtr)

        If type = PTWindowsHook.PTHookType.WH_GETMESSAGE Then

            Dim mouseMsg As PTMouseEvents = wParam.ToInt32

            If mouseMsg = PTMouseEvents.WM_LBUTTONDOWN Or mouseMsg = PTMouseEvents.WM_NCLBUTTONDOWN Then
                Reset()
                mLeftDown = True
            ElseIf mouseMsg = PTMouseEvents.WM_LBUTTONUP Or mouseMsg = PTMouseEvents.WM_NCLBUTTONUP Then
                Reset()
            ElseIf mouseMsg = PTMouseEvents.WM_RBUTTONDOWN Or mouseMsg = PTMouseEvents.WM_NCRBUTTONDOWN Then
                Reset()
                mRightDown = True
            ElseIf mouseMsg = PTMouseEvents.WM_RBUTTONUP Or mouseMsg = PTMouseEvents.WM_NCRBUTTONUP Then
                Reset()
            ElseIf mouseMsg = PTMouseEvents.WM_XBUTTONDOWN Or mouseMsg = PTMouseEvents.WM_NCXBUTTONDOWN Then
                Reset()
                mXDown = True
            ElseIf mouseMsg = PTMouseEvents.WM_XBUTTONUP Or mouseMsg = PTMouseEvents.WM_NCXBUTTONUP Then
                Reset()
            ElseIf mouseMsg = PTMouseEvents.WM_NCMOUSEMOVE Or mouseMsg = PTMouseEvents.WM_MOUSEMOVE Then
                Reset()
            End If

        End If
    End Sub

    Public Overloads Overrides Function ToString() As String
        If mLeftDown Then
            Return "left"
        ElseIf mRightDown Then
            Return "right"
        ElseIf mXDown Then
            Return "X"
        Else
            Return "none"
        End If
    End Function

    Public ReadOnly Property mouseDown() As Boolean
        Get
            Return mLeftDown Or mRightDown Or mXDown
        End Get
    End Property

    Public ReadOnly Property leftDown() As Boolean
        Get
            Return mLeftDown
        End Get
    End Property

    Public ReadOnly Property rightDown() As Boolean
        Get
            Return mRightDown
        End Get
    End Property

    Public ReadOnly Property xDown() As Boolean
        Get
            Return mXDown
        End Get
    End Property
End Class
End Namespace
