''' <summary>
''' What an order ticket does: open a new position, close an open one (OpenPosition), or reverse
''' one (close it and open the opposite side).
''' </summary>
Public Enum PTOrderOperationType
    Open
    Close
    Reverse
End Enum
