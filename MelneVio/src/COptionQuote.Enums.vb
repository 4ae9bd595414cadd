' Declares status codes and interpolation modes for option quotes, plus a comparer that orders
' cached account option rows. The comparer runs a fixed chain of tie-breakers and returns at the
' first one where the two rows differ, so earlier checks outrank later ones. The chain goes from
' filtering and price status through staleness and the volatility, delta, expiry and strike
' statuses, then to the rounded value with sortPriority, and ends with a direction chosen by the
' row's price type.
Imports IxroLor
Imports MelneVio.modSharedFunctions
Imports BridgeTraderInterfaces

Partial Public Class COptionQuote

    Public Enum genericStatus
        Failed
        ''' <summary>
        ''' None shares the value 0 with Failed, so a status of None cannot be told apart from
        ''' Failed. Any check for Failed, such as the comparer's, also matches None.
        ''' </summary>
        None = Failed
        Success
        OutOfRange
        InvalidInterpolationData
    End Enum

    ''' <summary>
    ''' Numbering starts at 1, so a field left at its default of 0 matches no named mode.
    ''' </summary>
    Friend Enum InterpolationMode
        ExactMatch = 1
        InterpolateStandardTenors
        InterpolateNonStandard
    End Enum

    Partial Private Class AccountOptionComparer
        Implements Collections.Generic.IComparer(Of accountOptionDataCache)
        Public Function Compare(ByVal x As accountOptionDataCache, ByVal y As accountOptionDataCache) As Integer Implements System.Collections.Generic.IComparer(Of accountOptionDataCache).Compare
            Dim i As Integer = -1
            Dim xRounded As Double, yRounded As Double
            ' Unfiltered rows, then rows whose PriceDataStatus is Success, then rows that are not
            ' ValueInvalid, come before the others.
            If x.FilteredOut And (Not y.FilteredOut) Then
                Return 1
            ElseIf (Not x.FilteredOut) And y.FilteredOut Then
                Return -1
            End If
            If x.status = PriceDataStatus.Success And Not y.status = PriceDataStatus.Success Then
                Return -1
            ElseIf Not x.status = PriceDataStatus.Success And y.status = PriceDataStatus.Success Then
                Return 1
            End If
            If x.status <> PriceDataStatus.ValueInvalid And y.status = PriceDataStatus.ValueInvalid Then
                Return -1
            ElseIf x.status = PriceDataStatus.ValueInvalid And y.status <> PriceDataStatus.ValueInvalid Then
                Return 1
            End If
            If x.settingsDateStale And (Not y.settingsDateStale) Then
                Return 1
            ElseIf (Not x.settingsDateStale) And y.settingsDateStale Then
                Return -1
            End If
            ' Among failed volatilities, OutOfRange sorts ahead of Failed (or None) and
            ' InvalidInterpolationData.
            If x.volatility.Status = genericStatus.OutOfRange And (y.volatility.Status = genericStatus.Failed Or y.volatility.Status = genericStatus.InvalidInterpolationData) Then
                Return -1
            ElseIf (x.volatility.Status = genericStatus.Failed Or x.volatility.Status = genericStatus.InvalidInterpolationData) And y.volatility.Status = genericStatus.OutOfRange Then
                Return 1
            End If
            ' When neither volatility succeeded, the lower sortPriority comes first. For example,
            ' priorities 1 and 2 put the 1 row first. Equal priorities fall through to the next
            ' check.
            If (Not y.volatility.Status = genericStatus.Success) And (Not x.volatility.Status = genericStatus.Success) And x.sortPriority < y.sortPriority Then
                Return -1
            ElseIf (Not y.volatility.Status = genericStatus.Success) And Not x.volatility.Status = genericStatus.Success And x.sortPriority > y.sortPriority Then
                Return 1
            End If
            ' Staleness is already equal here. When both rows are stale, the later settingsDate
            ' comes first.
            If x.settingsDateStale AndAlso y.settingsDateStale AndAlso x.settingsDate < y.settingsDate Then
                Return 1
            ElseIf x.settingsDateStale AndAlso y.settingsDateStale AndAlso x.settingsDate > y.settingsDate Then
                Return -1
            End If
            ' This applies only when neither row is stale: a successful volatility then wins
            ' before delta and expiry are looked at. For two stale rows with the same date,
            ' volatility only counts after deltaStatus and dteStatus, at the check further down.
            If Not y.settingsDateStale AndAlso Not x.volatility.Status = genericStatus.Success AndAlso y.volatility.Status = genericStatus.Success Then
                Return 1
            ElseIf Not x.settingsDateStale AndAlso x.volatility.Status = genericStatus.Success AndAlso Not y.volatility.Status = genericStatus.Success Then
                Return -1
            End If
            If x.deltaStatus = genericStatus.Success And Not y.deltaStatus = genericStatus.Success Then
                Return -1
            ElseIf Not x.deltaStatus = genericStatus.Success And y.deltaStatus = genericStatus.Success Then
                Return 1
            End If
            If x.dteStatus = genericStatus.Success And Not y.dteStatus = genericStatus.Success Then
                Return -1
            ElseIf Not x.dteStatus = genericStatus.Success And y.dteStatus = genericStatus.Success Then
                Return 1
            End If
            If x.volatility.Status = genericStatus.Success And Not y.volatility.Status = genericStatus.Success Then
                Return -1
            ElseIf Not x.volatility.Status = genericStatus.Success And y.volatility.Status = genericStatus.Success Then
                Return 1
            End If
            If x.strikeStatus = genericStatus.Success And Not y.strikeStatus = genericStatus.Success Then
                Return -1
            ElseIf Not x.strikeStatus = genericStatus.Success And y.strikeStatus = genericStatus.Success Then
                Return 1
            End If

            ' Both raw values are rounded by the same call before comparing, so values that differ
            ' only beyond that rounding count as equal.
            xRounded = RoundToDecimals(x.value.Raw, _sortDirection)
            yRounded = RoundToDecimals(y.value.Raw, _sortDirection)

            ' Equal rounded values are ordered by lower sortPriority first, and give 0 only when
            ' the priorities also match.
            If yRounded = xRounded And x.sortPriority < y.sortPriority Then
                Return -1
            ElseIf yRounded = xRounded And x.sortPriority > y.sortPriority Then
                Return 1
            ElseIf yRounded = xRounded Then
                Return 0
            End If

            ' The values differ here, and the direction depends on x's price type. Volatility and
            ' Rho put the larger value first; Gamma and Strike put the smaller first. With Strike
            ' values 95 and 100, 95 sorts first.
            Select Case x.priceTypeForSort
                Case PriceValueTypes.Volatility
                    If yRounded <= xRounded Then
                        Return -1
                    Else
                        Return 1
                    End If
                ' For delta, rows with different values still compare as equal.
                Case PriceValueTypes.delta
                    Return 0
                Case PriceValueTypes.Gamma
                    If yRounded >= xRounded Then
                        Return -1
                    Else
                        Return 1
                    End If
                Case PriceValueTypes.Strike
                    If yRounded >= xRounded Then
                        Return -1
                    Else
                        Return 1
                    End If
                Case PriceValueTypes.Rho
                    If yRounded <= xRounded Then
                        Return -1
                    Else
                        Return 1
                    End If
                ' For dte, a larger x than y gives -1, so longer expiries come first.
                Case PriceValueTypes.dte
                    If yRounded > xRounded Then
                        Return 1
                    Else
                        Return -1
                    End If
            End Select
            ' Price types not listed above reach this line and return -1, meaning x comes before
            ' y.
            Return i
        End Function
    End Class
End Class
