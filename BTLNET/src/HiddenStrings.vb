''' <summary>
''' The lookup of the library's hidden strings. The strings themselves are not part of this source,
''' so every member returns the key it is given, as text, undecoded: t(Of String)(123UI) gives
''' "123" and t("abc") gives "abc". A job that depends on such a string behaves as that leaves it.
''' </summary>
Friend Module HiddenStrings
    Private Function KeyText(Of T)(ByVal key As Object) As T
        Return DirectCast(CObj(Convert.ToString(key, Globalization.CultureInfo.InvariantCulture)), T)
    End Function

    Friend Function t(Of TResult)(ByVal key As UInteger) As TResult
        Return KeyText(Of TResult)(key)
    End Function
    Friend Function t(ByVal key As Object) As String
        Return KeyText(Of String)(key)
    End Function
    Friend Function u(Of TResult)(ByVal key As UInteger) As TResult
        Return KeyText(Of TResult)(key)
    End Function
    Friend Function v(Of TResult)(ByVal key As UInteger) As TResult
        Return KeyText(Of TResult)(key)
    End Function
    Friend Function v(ByVal key As Object) As String
        Return KeyText(Of String)(key)
    End Function
    Friend Function w(Of TResult)(ByVal key As UInteger) As TResult
        Return KeyText(Of TResult)(key)
    End Function
    Friend Function w(ByVal key As Object) As String
        Return KeyText(Of String)(key)
    End Function
    Friend Function x(Of TResult)(ByVal key As UInteger) As TResult
        Return KeyText(Of TResult)(key)
    End Function
    Friend Function x(ByVal key As Object) As String
        Return KeyText(Of String)(key)
    End Function
End Module

''' <summary>
''' String-table entries the library's messages and keys come from; like the members above, each
''' is its own key, undecoded.
''' </summary>
Friend Module HiddenStringTable
    Friend Const st598 As String = "598"
    Friend Const st616 As String = "616"
    Friend Const st1655 As String = "1655"
    Friend Const st1842 As String = "1842"
    Friend Const st2436 As String = "2436"
End Module
