' Shared helpers: building and reading XML nodes, parsing dates and numbers with fallbacks,
' rounding, diffing two XML documents, averaging bid and ask from a chosen price source, a
' per-symbol minute-by-minute history cache, a long-to-int bit reinterpretation and a median. The
' module-level cache objects are created once when the module is first used, each built from the
' one declared above it. updateCache appends snapshots to a per-symbol list and getCache reads
' them back. Both rely on FindLastIndexAtOrBefore, which expects each list to be ordered by
' validDate, oldest first.
Imports System.Xml

Public Module modSharedFunctions
    ''' <summary>
    ''' Used by ParseDoubleOrDefault so that "." is the decimal separator whatever the machine
    ''' culture is.
    ''' </summary>
    Public ReadOnly USCULTURE As System.Globalization.CultureInfo = New System.Globalization.CultureInfo("en-US")

    Friend Tolerance As Double = 0.00001
    Friend SpotPriceCache As CPrices.spotPriceCacheBase = New CPrices.spotPriceCacheBase(0, 0, 0)
    ''' <summary>
    ''' Module fields initialize in declaration order, so SpotPriceCache already exists here; the
    ''' same holds for StatusCache, DefaultVolStatusCache and DefaultInterestRateValues below.
    ''' Moving a line above the field it uses would pass Nothing.
    ''' </summary>
    Friend PriceDataLevelsCache As COptionQuote.priceDataLevels = COptionQuote.priceDataLevels.Create(SpotPriceCache, 0.0, Nothing)

    Friend ReadOnly ValueCacheInstance As COptionQuote.valueCache = New COptionQuote.valueCache(0, 0)
    Friend StatusCache As COptionQuote.volStatusCache = COptionQuote.volStatusCache.CreateCache(0, 0, COptionQuote.genericStatus.Failed, 0, 0)
    Friend VolCache As COptionQuote.volCache = COptionQuote.volCache.CreateCache(StatusCache)
    Friend DefaultVolStatusCache As COptionQuote.volStatusCache = COptionQuote.volStatusCache.CreateCache(Tolerance, Tolerance, COptionQuote.genericStatus.Failed, 0, 0)
    Friend DefaultVolCache As COptionQuote.volCache = COptionQuote.volCache.CreateCache(DefaultVolStatusCache)

    Friend ReadOnly DefaultInterestRateValues As COptionQuote.IRValues = New COptionQuote.IRValues(0, 0)
    Friend ReadOnly InterestRateSet As COptionQuote.InterestRates = New COptionQuote.InterestRates(DefaultInterestRateValues)

    ''' <summary>
    ''' The element has an empty namespace and is not attached; the caller must append it.
    ''' </summary>
    Friend Function CreateXmlElement(ByRef x As XmlDocument, ByVal LocalName As String) As XmlNode
        Return x.CreateNode(XmlNodeType.Element, LocalName, "")
    End Function

    ''' <summary>
    ''' The attribute is created through OwnerDocument, so x must be a node owned by a document.
    ''' SetNamedItem replaces an existing attribute of the same name instead of adding a duplicate.
    ''' </summary>
    Friend Sub SetXmlAttribute(ByRef x As XmlNode, ByVal attributeName As String, ByVal attributeValue As Object)
        Dim xd As XmlDocument
        xd = x.OwnerDocument
        Dim attr As XmlAttribute
        attr = xd.CreateAttribute(attributeName)
        attr.Value = attributeValue
        x.Attributes.SetNamedItem(attr)
    End Sub

    ''' <summary>
    ''' Returns Nothing when the attribute is absent, so callers can tell a missing attribute from
    ''' an empty one.
    ''' </summary>
    Friend Function GetXmlAttributeValue(ByRef x As XmlNode, ByVal attributeName As String) As Object
        Dim thisAttrib As XmlAttribute
        thisAttrib = x.Attributes.GetNamedItem(attributeName)
        GetXmlAttributeValue = Nothing
        If Not thisAttrib Is Nothing Then GetXmlAttributeValue = thisAttrib.Value
    End Function

    Friend Sub AppendXmlNumber(ByRef x As XmlDocument, ByRef xNode As XmlNode, ByVal LocalName As String, ByVal value As Double)
        Dim sValue As String
        ' Str always writes "." as the decimal point and adds a leading space for non-negative
        ' values, so 1.5 is written as " 1.5" and -2 as "-2".
        sValue = Str(value)
        AppendXmlText(x, xNode, LocalName, sValue)
    End Sub

    Friend Sub AppendXmlText(ByRef x As XmlDocument, ByRef xNode As XmlNode, ByVal LocalName As String, ByVal value As String)
        Dim newchildNode As XmlNode
        newchildNode = CreateXmlElement(x, LocalName)
        newchildNode.InnerText = value
        xNode.AppendChild(newchildNode)
    End Sub

    Friend Function FormatDateKey(ByVal dateAndTime As Date) As String
        Dim timeOnly As Date
        timeOnly = Nothing
        ' A Date left as Nothing has the date part of day one, year one, which is the date part
        ' TimeSerial produces. For such time-only values only the clock part is written, for
        ' example "14:05:09". Only the second branch fixes the invariant culture.
        If timeOnly.Month = dateAndTime.Month And timeOnly.Year = dateAndTime.Year And timeOnly.Day = dateAndTime.Day Then
            FormatDateKey = dateAndTime.ToString("HH:mm:ss")
            Exit Function
        End If
        FormatDateKey = dateAndTime.ToString("MM/dd/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture)
    End Function

    Friend Function ParseDateTimeText(ByVal dateAndTime As String) As Date
        Dim sDate() As String
        Dim sTime() As String
        Dim theDate As String = ""
        Dim theTime As String = ""
        Dim hours As String, mins As String, seconds As String
        Dim LocalIsPM As Boolean, LocalIsAM As Boolean
        Dim pos As Short
        Try
            pos = CShort(InStr(dateAndTime, " "))
            ' A value with no space, or with no "/", is a single part: it is a date if it has "/",
            ' otherwise a time. Otherwise the split is at the first space.
            If pos = 0 Or InStr(dateAndTime, "/") = 0 Then
                If InStr(dateAndTime, "/") <> 0 Then
                    theDate = dateAndTime
                Else
                    theTime = dateAndTime
                End If
            Else
                theDate = Trim(Left(dateAndTime, pos))
                theTime = Right(dateAndTime, Len(dateAndTime) - pos)
            End If
            hours = "0"
            mins = "0"
            seconds = "0"
            If Len(theTime) > 0 Then
                If InStr(UCase(theTime), "PM") > 0 Then
                    LocalIsPM = True
                ElseIf InStr(UCase(theTime), "AM") > 0 Then
                    LocalIsAM = True
                End If
                pos = CShort(InStr(theTime, " "))
                ' Drops anything after the first space, such as the AM/PM marker, before splitting
                ' on ":".
                If pos > 0 Then theTime = Trim(Left(theTime, pos))
                sTime = Split(theTime, ":")
                ' If there is no ":", only hours is assigned and the index error leaves minutes at
                ' "0". Seconds are optional.
                Try
                    hours = sTime(0)
                    mins = sTime(1)
                Catch ex As Exception
                End Try
                If UBound(sTime) > 1 Then seconds = sTime(2)
                ' 12-hour conversion: "2:05 PM" gives hours 14 and "12:30 AM" gives hours 0.
                ' "12:30 PM" keeps 12.
                If LocalIsPM And CShort(hours) < 12 Then hours = CStr(CShort(hours) + 12)
                If LocalIsAM And hours = "12" Then hours = "0"
            End If
            If Len(theDate) <= 0 Then
                ParseDateTimeText = TimeSerial(CShort(hours), CShort(mins), CShort(seconds))
            Else
                ' The date text is read as month/day/year. The DateSerial and TimeSerial results
                ' are turned into strings and re-parsed by CDate, so both steps use the current
                ' culture.
                sDate = Split(theDate, "/")
                ParseDateTimeText = CDate(CStr(DateSerial(CInt(sDate(2)), CInt(sDate(0)), CInt(sDate(1)))) & " " & CStr(TimeSerial(CShort(hours), CShort(mins), CShort(seconds))))
            End If
        Catch ex As Exception
            ' Any failure, for example a non-numeric part, returns the OLE Automation zero date
            ' instead of throwing.
            ParseDateTimeText = Date.FromOADate(0)
        End Try
    End Function

    Friend Function ParseDoubleOrDefault(ByVal value As String, Optional ByVal defRn As Double = 0) As Double
        ParseDoubleOrDefault = defRn
        Try
            ' TryParse writes straight into the return value and sets it to 0 on failure, so defRn
            ' is restored in the Else branch. NumberStyles.Any accepts thousands separators, so
            ' "1,234.5" gives 1234.5.
            If Double.TryParse(value, System.Globalization.NumberStyles.Any, USCULTURE, ParseDoubleOrDefault) Then
            Else
                ParseDoubleOrDefault = defRn
            End If
        Catch ex As Exception
            ParseDoubleOrDefault = defRn
        End Try
    End Function

    Friend Function ParseInt16(ByVal value As String) As Short
        ParseInt16 = 0
        Try
            ' Val reads only the leading numeric prefix: "12abc" gives 12 and "abc" gives 0.
            ' Out-of-range results such as "40000" overflow in CShort, and the exception leaves 0.
            ParseInt16 = CShort(Val(value))
        Catch ex As Exception
        End Try
    End Function

    Friend Function ParseInt32(ByVal value As String) As Integer
        ParseInt32 = 0
        Try
            ' Works like ParseInt16 but with the Int32 range. CInt rounds .5 to the nearest even
            ' number, so "2.5" gives 2.
            ParseInt32 = CInt(Val(value))
        Catch ex As Exception
        End Try
    End Function

    Friend Function RoundToDecimals(ByVal value As Double, Optional ByVal digits As Integer = 0) As Double
        ' Math.Round accepts only 0 to 15 digits.
        If digits < 0 Or digits > 15 Then
            Throw New ArgumentOutOfRangeException("digits", "digits parameter must be between 0 and 15.")
        ElseIf value.Equals(System.Double.NaN) Or value.Equals(System.Double.NegativeInfinity) Then
            RoundToDecimals = 0
        Else
            ' AwayFromZero rounds 2.5 to 3 and -2.5 to -3, where the default rounding would give 2
            ' and -2.
            RoundToDecimals = Math.Round(value, digits, MidpointRounding.AwayFromZero)
        End If
    End Function

    ''' <summary>
    ''' Builds a root, named after the first document's root, holding only the differences. For
    ''' example, first &lt;a x="1"&gt;&lt;p&gt;1&lt;/p&gt;&lt;q&gt;2&lt;/q&gt;&lt;/a&gt; and second
    ''' &lt;a x="2"&gt;&lt;p&gt;1&lt;/p&gt;&lt;r&gt;3&lt;/r&gt;&lt;/a&gt; give &lt;a
    ''' x="2"&gt;&lt;q/&gt;&lt;r&gt;3&lt;/r&gt;&lt;/a&gt;. ChildNodes(0) must be the root element,
    ''' so nothing may precede it.
    ''' </summary>
    Friend Function MergeXmlDocuments(ByRef firstDoc As XmlDocument, ByRef secondDoc As XmlDocument) As XmlNode
        Dim firstNode As XmlNode, secondNode As XmlNode
        Dim firstAttr As XmlAttribute, secondAttr As XmlAttribute
        Dim rootNode As XmlNode
        Dim mergedDoc As New XmlDocument
        mergedDoc.AppendChild(CreateXmlElement(mergedDoc, firstDoc.ChildNodes(0).Name))

        For Each firstNode In firstDoc.ChildNodes(0).ChildNodes
            ' "//" searches the whole second document. A first-document child whose name appears
            ' nowhere there is emitted as an empty element.
            secondNode = secondDoc.SelectSingleNode("//" & firstNode.Name)
            If secondNode Is Nothing Then
                mergedDoc.ChildNodes(0).AppendChild(CreateXmlElement(mergedDoc, firstNode.Name))
            End If
        Next

        For Each secondNode In secondDoc.ChildNodes(0).ChildNodes
            ' The leading "//" makes the search absolute, so it covers the whole first document,
            ' not just this root. Children that are new, or whose InnerText differs, are
            ' deep-copied; unchanged ones are left out.
            firstNode = firstDoc.ChildNodes(0).SelectSingleNode("//" & secondNode.Name)
            If firstNode Is Nothing Then
                mergedDoc.ChildNodes(0).AppendChild(mergedDoc.ImportNode(secondNode, True))
            ElseIf secondNode.InnerText <> firstNode.InnerText Then
                mergedDoc.ChildNodes(0).AppendChild(mergedDoc.ImportNode(secondNode, True))
            End If
        Next

        ' Root attributes that are missing from the second document are written with an empty
        ' value.
        For Each firstAttr In firstDoc.ChildNodes(0).Attributes
            secondAttr = secondDoc.ChildNodes(0).Attributes(firstAttr.Name)
            If secondAttr Is Nothing Then
                rootNode = mergedDoc.ChildNodes(0)
                SetXmlAttribute(rootNode, firstAttr.Name, "")
            End If
        Next

        ' Root attributes that are new or changed in the second document carry the second
        ' document's value.
        For Each secondAttr In secondDoc.ChildNodes(0).Attributes
            firstAttr = firstDoc.ChildNodes(0).Attributes(secondAttr.Name)
            If firstAttr Is Nothing Then
                rootNode = mergedDoc.ChildNodes(0)
                SetXmlAttribute(rootNode, secondAttr.Name, secondAttr.Value)
            ElseIf secondAttr.Value <> firstAttr.Value Then
                rootNode = mergedDoc.ChildNodes(0)
                SetXmlAttribute(rootNode, secondAttr.Name, secondAttr.Value)
            End If
        Next

        Return mergedDoc.ChildNodes(0)
    End Function

    Friend Enum PriceSource
        RawRaw = 0
        SiteRaw = 1
        SiteCore = 2
        Trader = 3
    End Enum

    ''' <summary>
    ''' Midpoint of bid and ask from the chosen source: bid 10 and ask 10.5 give 10.25.
    ''' </summary>
    Friend Function GetAveragePrice(ByRef Prices As IxroLor.IPrices, ByVal x As PriceSource) As Double
        GetAveragePrice = 0
        Dim BidPrice As Double, askPrice As Double
        BidPrice = getAsPriceDataLevels(Prices, IxroLor.PriceValueTypes.bid, x)
        askPrice = getAsPriceDataLevels(Prices, IxroLor.PriceValueTypes.ask, x)
        GetAveragePrice = (BidPrice + askPrice) / 2
    End Function

    Private Function getAsPriceDataLevels(ByRef Prices As IxroLor.IPrices, ByVal valueType As IxroLor.PriceValueTypes, ByVal x As PriceSource) As Double
        Dim p As CPrices
        ' The conversion needs the concrete CPrices type; any other IPrices implementation throws
        ' InvalidCastException.
        p = Prices
        Dim priceLevel As PriceSource
        priceLevel = x
        getAsPriceDataLevels = 0
        ' A PriceSource value with no matching Case leaves 0.
        Select Case priceLevel
            Case PriceSource.SiteRaw
                getAsPriceDataLevels = p.GetRawPriceValue(valueType)
            Case PriceSource.SiteCore
                getAsPriceDataLevels = p.GetCorePriceValue(valueType)
            Case PriceSource.Trader
                getAsPriceDataLevels = p.GetUnadjustedPrice(valueType)
            Case PriceSource.RawRaw
                getAsPriceDataLevels = p.GetPriceValue(valueType)
        End Select
    End Function

    Public Function IsENDate(ByVal value As String) As Boolean
        Dim result As Date
        Return TryParseDateEnglish(value, result)
    End Function

    ''' <summary>
    ''' Nothing as the default makes result the minimum Date when a non-format error occurs.
    ''' </summary>
    Public Function TryParseDateEnglish(ByVal value As String, ByRef result As Date) As Boolean
        Return TryParseDateEnglish(value, System.Globalization.DateTimeStyles.None, result, Nothing)
    End Function

    Public Function TryParseDateEnglish(ByVal value As String, ByVal styles As System.Globalization.DateTimeStyles, ByRef result As Date, ByVal defaultValue As Date) As Boolean
        TryParseDateEnglish = False
        ' Text that does not parse raises a FormatException that keeps the parse error as
        ' InnerException, rather than returning False. Only other exceptions, such as a Nothing
        ' value, return False and set result to defaultValue.
        Try
            result = Date.Parse(value, System.Globalization.CultureInfo.InvariantCulture, styles)
            Return True
        Catch ex As FormatException
            If Not String.IsNullOrEmpty(value) Then
                Throw New FormatException(String.Format("dateFormatError", value), ex)
            Else
                Throw New FormatException("invalidDateFormat", ex)
            End If
        Catch ex As Exception
            result = defaultValue
            TryParseDateEnglish = False
        End Try

    End Function

    Public Function ParseExactDateEnglish(ByVal value As String, ByVal format As String) As Date
        ' Throws FormatException unless value matches format exactly.
        Return Date.ParseExact(value, format, System.Globalization.CultureInfo.InvariantCulture) 'the IFormatProvider is for a date.
    End Function

    ''' <summary>
    ''' One snapshot per symbol per minute: validDate is the time the data is valid for, and
    ''' dateAdded is the UTC time the entry was created.
    ''' </summary>
    Public Class cacheData
        Public validDate As Date
        Public dateAdded As Date
        Public prices As IxroLor.IPrices
        Public settings As IxroLor.ICompanySettingsCollection
    End Class

    ''' <summary>
    ''' Kept oldest to newest by validDate, because updateCache only appends entries for later
    ''' minutes.
    ''' </summary>
    Public Class historyList
        Inherits LinkedList(Of cacheData)
    End Class

    Public Class symbolCacheContainer
        Inherits Dictionary(Of String, historyList)
    End Class

    ''' <summary>
    ''' Records prices and settings for symbol under the minute of newDateValid, then trims history
    ''' older than MaxMinutesToSave minutes.
    ''' </summary>
    Public Sub updateCache(ByVal symbol As String, ByVal newDateValid As Date, ByRef Prices As IxroLor.IPrices, ByRef Settings As IxroLor.ICompanySettingsCollection, ByRef cacheContainer As symbolCacheContainer, ByVal MaxMinutesToSave As Integer)

        Dim dateAddedsecondsZero As DateTime
        dateAddedsecondsZero = New DateTime(newDateValid.Year, newDateValid.Month, newDateValid.Day, newDateValid.Hour, newDateValid.Minute, 0)

        Dim rVal As historyList = Nothing

        ' The container lock is held only for the get-or-add step. Later work locks the symbol's
        ' own list, so other symbols are not blocked.
        SyncLock CType(cacheContainer, ICollection).SyncRoot
            If Not cacheContainer.TryGetValue(symbol, rVal) Then
                rVal = New historyList
                cacheContainer.Add(symbol, rVal)
            End If
        End SyncLock

        If rVal Is Nothing Then Exit Sub
        SyncLock CType(rVal, ICollection).SyncRoot
            Dim saveCache As Boolean = True
            Dim currentCacheData As cacheData = Nothing
            If rVal.Count > 0 Then
                ' we have previous values.
                currentCacheData = rVal.LastOrDefault
                ' Same minute as the last entry: that entry is overwritten. Last entry at 10:05:30
                ' and new at 10:05:45 both fall in 10:05.
                If New DateTime(currentCacheData.validDate.Year, currentCacheData.validDate.Month, currentCacheData.validDate.Day, currentCacheData.validDate.Hour, currentCacheData.validDate.Minute, 0) = dateAddedsecondsZero Then
                    saveCache = False
                ElseIf dateAddedsecondsZero < currentCacheData.validDate Then
                    currentCacheData = Nothing
                    saveCache = False
                End If
            End If
            If Not currentCacheData Is Nothing Or saveCache Then
                If saveCache Then
                    'Fresh add or first add.
                    currentCacheData = New cacheData
                    currentCacheData.dateAdded = Date.UtcNow
                    rVal.AddLast(currentCacheData)
                End If
                ' Arguments that are Nothing leave existing fields alone, so an overwrite can
                ' update just one of them. The concrete-type conversions throw if other
                ' implementations are passed.
                If Not Prices Is Nothing Then currentCacheData.prices = CType(Prices, CPrices).GetWrappedPrices()
                If Not Settings Is Nothing Then currentCacheData.settings = CType(Settings, CCompanySettingsCollection).GetWrappedSettings()
                currentCacheData.validDate = newDateValid
                If rVal.Count > 1 Then
                    ' Trimming keeps the last entry at or before the cutoff, so a lookup at the
                    ' cutoff still finds data. Entries at minutes 0 to 10, a new value at 10 and
                    ' MaxMinutesToSave 5 give a cutoff of 5; index 5 is found, and minutes 0 to 4
                    ' are removed.
                    If rVal.ElementAtOrDefault(0).validDate < newDateValid.AddMinutes(-1 * MaxMinutesToSave) Then
                        Dim i As Integer
                        i = FindLastIndexAtOrBefore(newDateValid.AddMinutes(-1 * MaxMinutesToSave), rVal) - 1
                        Dim ii As Integer
                        ii = 0
                        Do While ii <= i
                            rVal.RemoveFirst()
                            ii = ii + 1
                        Loop
                    End If
                End If
            End If
        End SyncLock
    End Sub

    ''' <summary>
    ''' Returns the stored entry itself, so changes to it change the cache. An unknown symbol, or no
    ''' entry at or before asOfDate, gives a new empty cacheData rather than Nothing.
    ''' </summary>
    Public Function getCache(ByVal symbol As String, ByVal asOfDate As Date, ByRef cacheContainer As symbolCacheContainer) As cacheData
        Dim rVal As New cacheData
        Dim lstCacheList As historyList = Nothing
        Dim bStatus As Boolean
        SyncLock CType(cacheContainer, ICollection).SyncRoot
            bStatus = cacheContainer.TryGetValue(symbol, lstCacheList)
        End SyncLock
        If bStatus AndAlso Not lstCacheList Is Nothing Then
            Dim nindex As Integer
            SyncLock CType(lstCacheList, ICollection).SyncRoot
                nindex = FindLastIndexAtOrBefore(asOfDate, lstCacheList)
                If nindex >= 0 Then rVal = lstCacheList.ElementAtOrDefault(nindex)
            End SyncLock
        End If
        Return rVal
    End Function

    ''' <summary>
    ''' Linear scan that stops at the first later entry, so it depends on the list being ordered. It
    ''' returns -1 for an empty list or when the first entry is already later. SyncLock is
    ''' re-entrant, so callers that already hold this lock do not deadlock.
    ''' </summary>
    Private Function FindLastIndexAtOrBefore(ByVal searchDate As Date, ByRef cacheList As historyList) As Integer
        Dim retIndex As Integer = -1

        SyncLock CType(cacheList, ICollection).SyncRoot
            Dim cnt As Integer = cacheList.Count - 1
            For x As Integer = 0 To cnt Step 1
                If cacheList.ElementAtOrDefault(x).validDate <= searchDate Then
                    retIndex = x
                Else
                    Exit For
                End If
            Next x

        End SyncLock
        Return retIndex

    End Function

    ''' <summary>
    ''' Keeps the low 32 bits on little-endian platforms without overflow checks: 4294967297 gives 1
    ''' and 2147483648 gives -2147483648.
    ''' </summary>
    Public Function LongToIntegerNoOverflow(ByVal value As Long) As Integer
        Dim lResult As New LongIntUnion
        lResult.RawBits = value
        Return lResult.IntegerValue
    End Function

    <System.Runtime.InteropServices.StructLayout(System.Runtime.InteropServices.LayoutKind.Explicit)> Private Structure LongIntUnion
        <System.Runtime.InteropServices.FieldOffset(0)> Public RawBits As Long
        <System.Runtime.InteropServices.FieldOffset(0)> Public IntegerValue As Integer
    End Structure

    ''' <summary>
    ''' Sorts the caller's list in place. An empty list gives 0. [3,1,2,4] becomes 1,2,3,4, and
    ''' (3+2)/2 gives 2.5; [5,1,9] gives the middle value 5.
    ''' </summary>
    Friend Function GetMedian(ByRef x As List(Of Double)) As Double
        GetMedian = 0
        Dim nIndex As Integer
        If x.Count <= 0 Then Exit Function
        x.Sort()
        nIndex = x.Count \ 2
        If x.Count Mod 2 = 0 Then
            GetMedian = (x.ElementAt(nIndex) + x.ElementAt(nIndex - 1)) / 2
        Else
            GetMedian = x.ElementAt(nIndex)
        End If
    End Function
End Module
