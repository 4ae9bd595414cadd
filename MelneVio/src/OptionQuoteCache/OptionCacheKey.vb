' Caches option quote data under a key made of option type, strike offsets, value date and
' optional bid/ask bounds. OptionCacheKey compares and hashes by content, so the dictionary-based
' OptionCacheStore matches a newly built key against a stored one. GetOrCreateEntry builds that
' key, finds or creates an OptionCacheEntry, stamps its access time and stores it. Each entry
' holds per-price-type dictionaries for the caller to fill.
Imports MelneVio
Namespace Global.OptionQuoteCache

    Friend Class OptionCacheKey
        Public ReadOnly MinPrice As Double?
        Public ReadOnly MaxPrice As Double?
        Public ReadOnly ValueDate As DateTime
        Public ReadOnly Offsets As List(Of Integer)
        Public ReadOnly OptionType As IxroLor.fxbOptionType
        Public Sub New(ByVal enumOptionTypeToUse As IxroLor.fxbOptionType, _
        ByVal strikes As List(Of Integer), ByVal d As DateTime, ByVal bid As Double?, ByVal ask As Double?)
            MinPrice = bid
            MaxPrice = ask
            ValueDate = d
            Offsets = strikes
            OptionType = enumOptionTypeToUse
            ' A Nothing strike list becomes an empty list, so Equals and GetHashCode can enumerate
            ' Offsets without a null check. A Nothing list and an empty list therefore give equal
            ' keys.
            If Offsets Is Nothing Then
                Offsets = New List(Of Integer)()
            End If
        End Sub
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Return Me.Equals(TryCast(obj, OptionCacheKey))
        End Function
        Public Overloads Function Equals(ByVal obj As OptionCacheKey) As Boolean
            If obj Is Nothing Then
                Return False
            End If
            If ReferenceEquals(Me, obj) Then
                Return True
            End If
            ' Missing prices become -1 and -999, so Nothing matches Nothing, but a bid of Nothing
            ' also equals a bid of -1. Offsets compare in order, so [1,2] differs from [2,1].
            Return ((((((Me.MinPrice.GetValueOrDefault(-1) = obj.MinPrice.GetValueOrDefault(-1)) And (Me.MaxPrice.GetValueOrDefault(-999) = obj.MaxPrice.GetValueOrDefault(-999))) And (Me.ValueDate = obj.ValueDate)) And Enumerable.SequenceEqual(Me.Offsets, obj.Offsets)) And (Me.OptionType = obj.OptionType)))
        End Function
        Public Overrides Function GetHashCode() As Integer
            ' Multiply-add in a Long: 17*23 plus the bid hash, and so on. The offset loop stops
            ' once the sum leaves Integer range. Fields hash with the same sentinels as Equals, so
            ' equal keys hash alike.
            Dim hash As Long = 17
            Try
                hash = (hash * 23) + Me.MinPrice.GetValueOrDefault(-1).GetHashCode()
                hash = (hash * 23) + Me.MaxPrice.GetValueOrDefault(-999).GetHashCode()
                hash = (hash * 23) + Me.ValueDate.GetHashCode()
                hash = (hash * 23) + Me.OptionType.GetHashCode()
                For Each intk As Integer In Me.Offsets
                    If hash > Integer.MaxValue OrElse hash < Integer.MinValue Then
                        Exit For
                    End If
                    hash = (hash * 23) + intk.GetHashCode()
                Next
            Catch ex As Exception
            End Try
            Return MelneVio.modSharedFunctions.LongToIntegerNoOverflow(hash)
        End Function
    End Class

    'Inherit Dictionary to expose timestamp info
    Friend Class OptionCacheStore
        Inherits Dictionary(Of OptionCacheKey, OptionCacheEntry)
        ''' <summary>
        ''' Set once, when the store is constructed.
        ''' </summary>
        Public ReadOnly CreatedUtc As DateTime
        Public Sub New()
            CreatedUtc = DateTime.UtcNow
        End Sub
        Friend Function GetOrCreateEntry(ByVal intStrikes As List(Of Integer), ByVal enumOptionTypeToUse As IxroLor.fxbOptionType, ByVal d As DateTime, ByVal bid As Double?, ByVal ask As Double?) As OptionCacheEntry
            Dim objReturn As OptionCacheEntry = Nothing
            Dim k As New OptionCacheKey(enumOptionTypeToUse, intStrikes, d, bid, ask)
            ' On a miss a new empty entry is made and the assignment below inserts it. On a hit
            ' the same entry is written back.
            If Me.TryGetValue(k, objReturn) = False Then
                objReturn = New OptionCacheEntry

            End If

            ' Stamped on every lookup, whether it hits or misses.
            objReturn.LastAccessUtc = DateTime.UtcNow
            Me.Item(k) = objReturn
            Return objReturn
        End Function
    End Class
    Friend Class OptionCacheEntry
        Public AccountDataByType As New Dictionary(Of IxroLor.PriceValueTypes, MelneVio.COptionQuote.accountOptionDataCacheList)
        Public PriceLevelsByType As New Dictionary(Of IxroLor.PriceValueTypes, MelneVio.COptionQuote.priceDataLevels)
        Public LastAccessUtc As DateTime = DateTime.UtcNow
        Public SyncRoot As Object = New Object
    End Class


End Namespace
