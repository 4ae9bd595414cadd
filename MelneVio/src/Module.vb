''' <summary>
''' The lookup of the library's hidden strings. The strings themselves are not part of this source,
''' so every member returns the key it is given, as text, undecoded: [Module].t(Of String)(123UI)
''' gives "123". A job that compares against such a string therefore never matches a real value
''' (a tenor unit, a currency code), and a name built from one shows the key.
''' </summary>
Friend NotInheritable Class [Module]

    Private Sub New()
    End Sub

    Private Shared Function KeyText(Of TResult)(ByVal key As UInteger) As TResult
        Return DirectCast(CObj(key.ToString(System.Globalization.CultureInfo.InvariantCulture)), TResult)
    End Function

    Friend Shared Function p(Of TResult)(ByVal key As UInteger) As TResult
        Return KeyText(Of TResult)(key)
    End Function

    Friend Shared Function q(Of TResult)(ByVal key As UInteger) As TResult
        Return KeyText(Of TResult)(key)
    End Function

    Friend Shared Function s(Of TResult)(ByVal key As UInteger) As TResult
        Return KeyText(Of TResult)(key)
    End Function

    Friend Shared Function t(Of TResult)(ByVal key As UInteger) As TResult
        Return KeyText(Of TResult)(key)
    End Function

    Friend Shared Function u(Of TResult)(ByVal key As UInteger) As TResult
        Return KeyText(Of TResult)(key)
    End Function

End Class
