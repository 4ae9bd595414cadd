Imports IxroLor

Namespace Global.Models.Application
''' <summary>
''' What the whole program shares once the user is logged in: the price service client (from the
''' broker link's ConfigureFxBRemote), the company's symbols, the log and the error messages.
''' </summary>
Public NotInheritable Class ApplicationModel

    Private Sub New()
    End Sub

    ''' <summary>The price service client; Nothing until a login configures it.</summary>
    Public Shared Property FxbRemoteCurrent As MelneVio.CPricesRemote

    ''' <summary>The symbols the company trades, by code, long name or position (from 1).</summary>
    Public Shared Property SymbolsCompany As ISymbolCollection

    ''' <summary>The program's log; until the start gives it a file it writes nothing.</summary>
    Public Shared Property Logger As New ProTrader.Utilities.PTLogger(Nothing)

    Public Shared ReadOnly Property AppMsgBox As New ProTrader.Utilities.PTMsgBox()

    ''' <summary>The long name (EUR/USD) of a symbol given by code or long name.</summary>
    Public Shared Function SymbolLongName(ByVal symbol As String) As String
        Return GetSymbol(symbol).SymbolLongName
    End Function

    ''' <summary>The code (EURUSD) of a symbol given by code or long name.</summary>
    Public Shared Function SymbolShortName(ByVal symbol As String) As String
        Return GetSymbol(symbol).Symbol
    End Function

    Public Shared Function GetSymbolDecimalPlaces(ByVal symbol As String) As Integer
        Return GetSymbol(symbol).DecimalPlaces
    End Function

    ''' <summary>
    ''' The decimal places strikes of the symbol take on the expiry: those of the strike increment
    ''' the settings give for it (0.0005 gives 4), else those of the symbol's prices.
    ''' </summary>
    Public Shared Function GetStrikeDecimalPlaces(ByVal symbol As String, ByVal expiry As Date) As Integer
        Dim places As Integer = GetSymbolDecimalPlaces(symbol)
        Dim prices As ICompanyPrices = ProTrader.Main.Main.ptApplication.GetCurrentPrice(symbol)
        Dim settings As IPricesSettings = If(prices Is Nothing OrElse prices.Settings Is Nothing, Nothing, prices.Settings.PricesSettings(expiry))
        If settings IsNot Nothing Then
            Dim increment As Decimal = CDec(settings.SettingsData(SettingValueTypes.OptionStrikeIncrement))
            If increment > 0 Then
                places = 0
                Do While increment <> Decimal.Truncate(increment)
                    increment *= 10
                    places += 1
                Loop
            End If
        End If
        Return places
    End Function

    Private Shared Function GetSymbol(ByVal symbol As String) As ISymbol
        Dim result As ISymbol = If(SymbolsCompany Is Nothing, Nothing, SymbolsCompany(symbol))
        If result Is Nothing Then Throw New ArgumentException("Unknown symbol [" & symbol & "]", NameOf(symbol))
        Return result
    End Function

End Class
End Namespace
