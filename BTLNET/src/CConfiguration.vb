Imports System.Globalization
Imports System.Xml
Imports BridgeTraderInterfaces

''' <summary>
''' The server's settings, pushed as a configuration event: rows of account, symbol, category,
''' tag, value and the time from which the value holds. A lookup takes the most specific rows (the
''' account and the symbol, then the account alone, then the symbol alone, then neither; account
''' 0 and an empty symbol stand for all) and of those the value valid at the time asked for.
''' Several rows under one key and time form a list.
''' </summary>
Public Class CConfiguration
    Implements IConfiguration

    ''' <summary>One configuration row.</summary>
    Public Class CConfigurationRow
        Public AccountNumber As Integer
        Public Symbol As String
        Public Category As String
        Public Tag As String
        Public Value As String
        Public ValidFrom As Date
    End Class

    Private _rows As New List(Of CConfigurationRow)

    ''' <summary>The remoting client and bridge trader it is made for keep no part in the lookups.</summary>
    Public Sub New(ByVal client As BTRemotingClient, ByVal bridgeTrader As CBridgeTrader)
    End Sub

    ''' <summary>
    ''' Replaces every row with those read; rows without a category or tag are skipped. Nothing
    ''' reads an export of the text, so createExportXMLCache keeps none.
    ''' </summary>
    Public Function Load(ByVal reader As XmlReader, ByVal createExportXMLCache As Boolean) As Boolean
        Dim doc As New XmlDocument()
        doc.Load(reader)
        Dim rows As New List(Of CConfigurationRow)
        For Each node As XmlNode In doc.DocumentElement.SelectNodes(CONFIG_ROW_TAG)
            Dim row As New CConfigurationRow With {
                .AccountNumber = ParseInteger(GetAttributeText(node, CONFIG_ACCOUNT_ATTR, "0"), 0),
                .Symbol = GetAttributeText(node, CONFIG_SYMBOL_ATTR, ""),
                .Category = GetAttributeText(node, CONFIG_CATEGORY_ATTR, ""),
                .Tag = GetAttributeText(node, CONFIG_TAG_ATTR, ""),
                .Value = GetAttributeText(node, CONFIG_VALUE_ATTR, node.InnerText),
                .ValidFrom = Date.MinValue}
            Dim validFrom As String = GetAttributeText(node, CONFIG_TIME_ATTR, "")
            If validFrom.Length > 0 Then row.ValidFrom = Date.Parse(validFrom, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal)
            If row.Category.Length > 0 AndAlso row.Tag.Length > 0 Then rows.Add(row)
        Next
        _rows = rows
        Return True
    End Function

    Public Function GetConfigRows(ByVal tag As String) As List(Of CConfigurationRow)
        Return _rows.Where(Function(r) String.Equals(r.Tag, tag, StringComparison.OrdinalIgnoreCase)).ToList()
    End Function

    ''' <summary>The values valid at time for the most specific rows, in load order; empty when none.</summary>
    Private Function Lookup(ByVal account As Integer, ByVal symbol As String, ByVal category As String, ByVal tag As String, ByVal time As Date) As List(Of String)
        Dim candidates = _rows.Where(Function(r) String.Equals(r.Category, category, StringComparison.OrdinalIgnoreCase) AndAlso
                                         String.Equals(r.Tag, tag, StringComparison.OrdinalIgnoreCase) AndAlso
                                         r.ValidFrom <= time AndAlso
                                         (r.AccountNumber = 0 OrElse r.AccountNumber = account) AndAlso
                                         (r.Symbol.Length = 0 OrElse String.Equals(r.Symbol, symbol, StringComparison.OrdinalIgnoreCase))).ToList()
        If candidates.Count = 0 Then Return candidates.Select(Function(r) r.Value).ToList()
        Dim best = candidates.Max(Function(r) Specificity(r))
        candidates = candidates.Where(Function(r) Specificity(r) = best).ToList()
        Dim latest As Date = candidates.Max(Function(r) r.ValidFrom)
        Return candidates.Where(Function(r) r.ValidFrom = latest).Select(Function(r) r.Value).ToList()
    End Function

    Private Shared Function Specificity(ByVal row As CConfigurationRow) As Integer
        Return If(row.AccountNumber <> 0, 2, 0) + If(row.Symbol.Length > 0, 1, 0)
    End Function

    ''' <summary>The latest value for the key, or Nothing.</summary>
    Public Function GetConfiguration(ByVal AccountNumber As Integer, ByVal Symbol As String, ByVal Category As String, ByVal Tag As String) As String
        Return GetConfigurationString(AccountNumber, Symbol, Category, Tag, Nothing, Date.MaxValue)
    End Function

    Public Function GetConfigurationString(ByVal AccountNumber As Integer, ByVal Symbol As String, ByVal Category As String, ByVal Tag As String, Optional ByVal DefaultValue As String = "", Optional ByVal Time As Date = #9/9/9999#) As String Implements IConfiguration.GetConfigurationString
        Dim values = Lookup(AccountNumber, Symbol, Category, Tag, Time)
        Return If(values.Count = 0, DefaultValue, values(values.Count - 1))
    End Function

    Public Function GetConfigurationDouble(ByVal AccountNumber As Integer, ByVal Symbol As String, ByVal Category As String, ByVal Tag As String, ByVal DefaultValue As Double, Optional ByVal Time As Date = #9/9/9999#) As Double Implements IConfiguration.GetConfigurationDouble
        Dim result As Double
        If Double.TryParse(GetConfigurationString(AccountNumber, Symbol, Category, Tag, Nothing, Time), NumberStyles.Float, CultureInfo.InvariantCulture, result) Then Return result
        Return DefaultValue
    End Function

    Public Function GetConfigurationInt(ByVal AccountNumber As Integer, ByVal Symbol As String, ByVal Category As String, ByVal Tag As String, ByVal DefaultValue As Integer, Optional ByVal Time As Date = #9/9/9999#) As Integer Implements IConfiguration.GetConfigurationInt
        Dim result As Integer
        If Integer.TryParse(GetConfigurationString(AccountNumber, Symbol, Category, Tag, Nothing, Time), NumberStyles.Integer, CultureInfo.InvariantCulture, result) Then Return result
        Return DefaultValue
    End Function

    ''' <summary>Every value of the key; with none, the default alone, or an empty list when the default is empty.</summary>
    Public Function GetConfigurationArrayList(ByVal AccountNumber As Integer, ByVal Symbol As String, ByVal Category As String, ByVal Tag As String, ByVal DefaultValue As String, Optional ByVal Time As Date = #9/9/9999#) As ArrayList Implements IConfiguration.GetConfigurationArrayList
        Dim values = Lookup(AccountNumber, Symbol, Category, Tag, Time)
        If values.Count = 0 AndAlso Not String.IsNullOrEmpty(DefaultValue) Then values.Add(DefaultValue)
        Return New ArrayList(values)
    End Function
End Class
