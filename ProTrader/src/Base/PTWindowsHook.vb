Namespace Base
''' <summary>
''' A Windows hook (user32 SetWindowsHookEx) on the messages of this thread: each message the hook
''' sees raises OnInvoked with the hook type and the message's wParam and lParam, then goes on to
''' the next hook. Dispose removes the hook.
''' </summary>
Public Class PTWindowsHook : Implements IDisposable

    Public Enum PTHookType As Integer
        WH_GETMESSAGE = 3
        WH_MOUSE = 7
    End Enum

    Public Delegate Sub OnInvokedEventHandler(ByVal type As PTHookType, ByVal wParam As IntPtr, ByVal lParam As IntPtr)
    Public Event OnInvoked As OnInvokedEventHandler

    Private Delegate Function HookProc(ByVal code As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr

    Private Declare Auto Function SetWindowsHookEx Lib "user32.dll" (ByVal idHook As Integer, ByVal lpfn As HookProc, ByVal hMod As IntPtr, ByVal dwThreadId As Integer) As IntPtr
    Private Declare Auto Function UnhookWindowsHookEx Lib "user32.dll" (ByVal hhk As IntPtr) As Boolean
    Private Declare Auto Function CallNextHookEx Lib "user32.dll" (ByVal hhk As IntPtr, ByVal nCode As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr

    Private ReadOnly mType As PTHookType
    ' Kept in a field so the delegate lives as long as the hook that calls it.
    Private ReadOnly mProc As HookProc
    Private mHook As IntPtr

    Public Sub New(ByVal type As PTHookType)
        mType = type
        mProc = AddressOf Invoked
#Disable Warning BC40000 ' the thread hook needs the native id of this thread
        mHook = SetWindowsHookEx(type, mProc, IntPtr.Zero, AppDomain.GetCurrentThreadId())
#Enable Warning BC40000
    End Sub

    Private Function Invoked(ByVal code As Integer, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
        ' A negative code is to be passed on untouched.
        If code >= 0 Then RaiseEvent OnInvoked(mType, wParam, lParam)
        Return CallNextHookEx(mHook, code, wParam, lParam)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If mHook <> IntPtr.Zero Then
            UnhookWindowsHookEx(mHook)
            mHook = IntPtr.Zero
        End If
    End Sub

End Class
End Namespace
