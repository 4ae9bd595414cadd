' Stands in for WPF's PresentationCore (System.Windows.TextAlignment), which Mono lacks: the program
' only marks list items right-aligned. Its version is the WPF assembly's, so references resolve.
<Assembly: System.Reflection.AssemblyVersion("4.0.0.0")>

Namespace Global.System.Windows

    ''' <summary>How text lines up in its box (the value WPF gives it).</summary>
    Public Enum TextAlignment
        Right = 1
    End Enum

End Namespace
