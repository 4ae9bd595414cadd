''' <summary>
''' Holds a country and a language for the IBridgeTraderLocale interface. Each property is private
''' and bound to the interface, so it is reachable only through that interface or through COM under
''' the ProgId. Each property just reads or writes its backing field.
''' </summary>
<System.Runtime.InteropServices.ProgId("BTLNET.CLocale")>
Public Class CLocale
    Implements BridgeTraderInterfaces.IBridgeTraderLocale

    Private sCountry As String
    Private sLanguage As String

    Private Property IBridgeTraderLocale_Country As String Implements BridgeTraderInterfaces.IBridgeTraderLocale.Country
        Get
            Return sCountry
        End Get
        Set(value As String)
            sCountry = value
        End Set
    End Property

    Private Property IBridgeTraderLocale_Language As String Implements BridgeTraderInterfaces.IBridgeTraderLocale.Language
        Get
            Return sLanguage
        End Get
        Set(value As String)
            sLanguage = value
        End Set
    End Property
End Class
