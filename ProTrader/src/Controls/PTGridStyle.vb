Namespace Controls
''' <summary>How the program's grids are drawn: the font, and the colours of a value that rose or fell.</summary>
Public Class PTGridStyle
    Public Font As New Font("Arial", 8.25!)
    Public HigherColor As Color = Color.Green
    Public LowerColor As Color = Color.Red
End Class
End Namespace
