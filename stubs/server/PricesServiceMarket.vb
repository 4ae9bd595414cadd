' Stands in for the broker's price server, which cannot be had: what it knows and how its prices
' move.

''' <summary>
''' The price service's data, read from the data folder: the symbols (symbols.xml), each symbol's
''' spot movement (prices/spots.xml) and each account's settings model per symbol (prices/settings.xml).
''' Spot prices are worked out from the time asked for, so two reads a while apart differ.
''' </summary>
Public Class PricesServiceMarket
    ''' <summary>The Account number whose settings serve every account without its own.</summary>
    Private Const AnyAccount As String = "*"
    Private Shared ReadOnly Epoch As New Date(2000, 1, 1)

    Private ReadOnly _symbols As ISymbolCollection = New CSymbolCollection()
    Public ReadOnly Property Symbols As ISymbolCollection
        Get
            Return _symbols
        End Get
    End Property
    Private ReadOnly _symbolList As New List(Of ISymbol)
    Private ReadOnly _spots As New Dictionary(Of String, XmlElement)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>Account number, then symbol code: the settings model's XML.</summary>
    Private ReadOnly _models As New Dictionary(Of String, Dictionary(Of String, String))
    Private ReadOnly _calendar As IFXCalendar = New CFXCalendar(True)

    Public Sub New(ByVal dataFolder As String)
        _symbols.ImportXML(LoadXml(Path.Combine(dataFolder, "symbols.xml")).DocumentElement.OuterXml)
        For i As Integer = 1 To _symbols.Count()
            _symbolList.Add(_symbols(i))
        Next
        For Each spot As XmlElement In LoadXml(Path.Combine(dataFolder, "prices", "spots.xml")).DocumentElement.SelectNodes("Spot")
            _spots(spot.GetAttribute("Symbol")) = spot
        Next
        For Each account As XmlElement In LoadXml(Path.Combine(dataFolder, "prices", "settings.xml")).DocumentElement.SelectNodes("Account")
            Dim models As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            For Each model As XmlElement In account.SelectNodes("*")
                Dim settings As ICompanySettings = New CCompanySettings(Nothing)
                settings.ImportXml(model.OuterXml)
                models(settings.Symbol) = model.OuterXml
            Next
            _models(account.GetAttribute("Number")) = models
        Next
    End Sub

    Private Shared Function LoadXml(ByVal file As String) As XmlDocument
        Dim doc As New XmlDocument
        doc.Load(file)
        Return doc
    End Function

    Public Function SymbolsXml() As String
        Return _symbols.ExportXML()
    End Function

    ''' <summary>A symbol by code or long name; an unknown one is refused.</summary>
    Private Function FindSymbol(ByVal symbol As String) As ISymbol
        Dim sym As ISymbol = If(String.IsNullOrEmpty(symbol), Nothing, _symbols(symbol))
        If sym Is Nothing Then Throw New ArgumentException("Unknown symbol: " & symbol)
        Return sym
    End Function

    ''' <summary>
    ''' Bid and ask at the time. The mid swings around the data's Mid by up to Move (relative) in
    ''' three waves of Period, 5.7 and 37.1 times Period seconds, weighing 0.2, 0.3 and 0.5 of the
    ''' swing, phased by the symbol's ID; bid and ask lie half the spread either side, rounded to
    ''' the symbol's decimal places.
    ''' </summary>
    Private Function Spot(ByVal sym As ISymbol, ByVal time As Date) As Double()
        Dim data As XmlElement = Nothing
        If Not _spots.TryGetValue(sym.Symbol, data) Then Throw New ArgumentException("No spot price for " & sym.Symbol)
        Dim period As Double = Number(data, "Period")
        Dim angle As Double = 2 * Math.PI * time.Subtract(Epoch).TotalSeconds / period
        Dim wave As Double = 0.2 * Math.Sin(angle + sym.ID) + 0.3 * Math.Sin(angle / 5.7 + 2 * sym.ID) + 0.5 * Math.Sin(angle / 37.1 + 3 * sym.ID)
        Dim mid As Double = Number(data, "Mid") * (1 + Number(data, "Move") * wave)
        Dim halfSpread As Double = Number(data, "Spread") / 2
        Return {Math.Round(mid - halfSpread, sym.DecimalPlaces), Math.Round(mid + halfSpread, sym.DecimalPlaces)}
    End Function

    Private Shared Function Number(ByVal data As XmlElement, ByVal name As String) As Double
        Return Double.Parse(data.GetAttribute(name), CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' The company prices of the account and symbol now: the spot price snapshot and the account's
    ''' settings model with each tenor's expiry date.
    ''' </summary>
    Public Function CompanyPricesXml(ByVal account As String, ByVal symbol As String, ByVal now As Date) As String
        Dim sym As ISymbol = FindSymbol(symbol)
        Dim models As Dictionary(Of String, String) = Nothing
        Dim model As String = Nothing
        If Not (_models.TryGetValue(If(account, ""), models) AndAlso models.TryGetValue(sym.Symbol, model)) Then
            If Not (_models.TryGetValue(AnyAccount, models) AndAlso models.TryGetValue(sym.Symbol, model)) Then
                Throw New ArgumentException("No prices settings for account " & account & " and symbol " & sym.Symbol)
            End If
        End If
        Dim settings As ICompanySettings = New CCompanySettings(Nothing)
        settings.ImportXml(model)
        For Each tenor As IPricesSettings In settings
            tenor.ExpirationDate = TenorExpiry(tenor.Tenor, now, sym)
        Next

        Dim doc As New XmlDocument
        Dim root As XmlElement = doc.CreateElement(mConstCompanyPrices)
        root.AppendChild(PriceData(doc, sym.Symbol, Spot(sym, now), sym.DecimalPlaces))
        Dim settingsModels As XmlElement = doc.CreateElement(mConstSettingsModels)
        settingsModels.InnerXml = settings.ExportXml()
        root.AppendChild(settingsModels)
        Return root.OuterXml
    End Function

    ''' <summary>
    ''' A price snapshot in the library's tags (its constants for Identifier, Bid, Ask and
    ''' Precision): identifier, bid, ask and, when not 0, the decimal places.
    ''' </summary>
    Private Shared Function PriceData(ByVal doc As XmlDocument, ByVal identifier As String, ByVal bidAsk As Double(), ByVal precision As Integer) As XmlElement
        Dim price As XmlElement = doc.CreateElement(mConstPriceData)
        price.SetAttribute(MelneVio.Constants.XmlAttrPriceIdentifier, identifier)
        price.SetAttribute(MelneVio.Constants.XmlAttrPriceBid, bidAsk(0).ToString("R", CultureInfo.InvariantCulture))
        price.SetAttribute(MelneVio.Constants.XmlAttrPriceAsk, bidAsk(1).ToString("R", CultureInfo.InvariantCulture))
        If precision <> 0 Then price.SetAttribute(MelneVio.Constants.XmlAttrPricePrecision, precision.ToString(CultureInfo.InvariantCulture))
        Return price
    End Function

    ''' <summary>
    ''' The expiry of a tenor (days, weeks, months or years: 1D, 2W, 3M, 1Y) counted from today and
    ''' moved on to the pair's next valid expiry day. The time of day is the client calendar's cut.
    ''' </summary>
    Private Function TenorExpiry(ByVal tenor As String, ByVal now As Date, ByVal sym As ISymbol) As Date
        Dim count As Integer = CInt(tenor.Substring(0, tenor.Length - 1))
        Dim expiry As Date
        Select Case Char.ToUpperInvariant(tenor(tenor.Length - 1))
            Case "D"c : expiry = now.Date.AddDays(count)
            Case "W"c : expiry = now.Date.AddDays(7 * count)
            Case "M"c : expiry = now.Date.AddMonths(count)
            Case "Y"c : expiry = now.Date.AddYears(count)
            Case Else : Throw New ArgumentException("Unknown tenor: " & tenor)
        End Select
        Do Until _calendar.IsValidExpiryDay(expiry.AddHours(12), sym.CCY1, sym.CCY2)
            expiry = expiry.AddDays(1)
        Loop
        Return expiry
    End Function

    ''' <summary>
    ''' The rate from a currency, or from a symbol's second currency, to the base currency at the
    ''' time, as a price snapshot named by the two currencies: straight from a symbol of the pair,
    ''' inverted from the reverse pair, or crossed through a currency both have a pair with.
    ''' </summary>
    Public Function ExchangeRateXml(ByVal symbol As String, ByVal baseCurrency As String, ByVal time As Date) As String
        Dim sym As ISymbol = If(String.IsNullOrEmpty(symbol), Nothing, _symbols(symbol))
        Dim fromCurrency As String = If(sym Is Nothing, symbol, sym.CCY2)
        Return PriceData(New XmlDocument, UCase(fromCurrency & baseCurrency), Rate(fromCurrency, baseCurrency, time), 0).OuterXml
    End Function

    ''' <summary>Bid and ask of one currency in another at the time (see ExchangeRateXml); an unknown pair is refused.</summary>
    Public Function Rate(ByVal fromCurrency As String, ByVal toCurrency As String, ByVal time As Date) As Double()
        Dim result As Double() = CrossRate(UCase(fromCurrency), UCase(toCurrency), time)
        If result Is Nothing Then Throw New ArgumentException("No exchange rate from " & fromCurrency & " to " & toCurrency)
        Return result
    End Function

    Private Function CrossRate(ByVal fromCurrency As String, ByVal toCurrency As String, ByVal time As Date) As Double()
        If fromCurrency = toCurrency Then Return {1.0, 1.0}
        Dim direct As Double() = PairRate(fromCurrency, toCurrency, time)
        If direct IsNot Nothing Then Return direct
        For Each via As String In _symbolList.SelectMany(Function(s) {s.CCY1, s.CCY2}).Distinct()
            Dim first As Double() = PairRate(fromCurrency, via, time)
            Dim second As Double() = PairRate(via, toCurrency, time)
            If first IsNot Nothing AndAlso second IsNot Nothing Then Return {first(0) * second(0), first(1) * second(1)}
        Next
        Return Nothing
    End Function

    ''' <summary>Bid and ask of one currency in another from a symbol of the two, or Nothing.</summary>
    Private Function PairRate(ByVal fromCurrency As String, ByVal toCurrency As String, ByVal time As Date) As Double()
        For Each sym As ISymbol In _symbolList
            If sym.CCY1 = fromCurrency AndAlso sym.CCY2 = toCurrency Then Return Spot(sym, time)
            If sym.CCY1 = toCurrency AndAlso sym.CCY2 = fromCurrency Then
                Dim quote As Double() = Spot(sym, time)
                Return {1 / quote(1), 1 / quote(0)}
            End If
        Next
        Return Nothing
    End Function
End Class
