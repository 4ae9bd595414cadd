' Wraps option pricing for one company's prices at one tenor. The caller constructs it, then calls
' Initialize, which resolves the price settings and the strike increment. Quote calls then fetch
' live or historical quotes from the remote price source and turn them into bid/ask values or a
' table of greeks. Each fetch through GetOptionValues or CreateGreekValuesCollection overwrites
' mOptQuote, so noOfferThisExpiry and ExpDate describe whichever quote was fetched last.
Option Strict On

Imports IxroLor
Imports ProTrader.Base
Imports MelneVio

Namespace Base
Public Class PTOptionQuoteRow

#Region " constants "

    Private Const mNOMINAL As Double = 0.00005

#End Region

#Region " Private Members "

    Private mApplication As PTApplication
    Public firstRow As Integer = 0
    Public lastRow As Integer = 59
    Protected mTenor As String
    Protected mPriceSettings As IPricesSettings
    Protected mCompanyPrices As ICompanyPrices
    ''' <summary>
    ''' Set by Initialize from the settings, or 0.0 when no settings exist. A value that scales to
    ''' zero turns off the strike-grid check in GetOptionValues.
    ''' </summary>
    Private mStrikeInc As Double
    ''' <summary>
    ''' Nothing until the first fetch, after which it holds the most recent quote. ExpDate
    ''' dereferences it without a check, so it must not be called before a fetch.
    ''' </summary>
    Private mOptQuote As IOptionQuote

#End Region

#Region " public enums "

    ''' <summary>
    ''' CreateGreekValuesCollection walks these values in declared order. volPercent is read from
    ''' the option calculation data rather than from the greek data.
    ''' </summary>
    Public Enum PTGreek
        delta
        gamma
        theta
        vega
        rho
        psi
        volPercent
    End Enum

#End Region

#Region " public readonny properties "

    Public ReadOnly Property daysToExpiration() As Double
        Get
            ' Fractional calendar days from the application's server time to the settings'
            ' expiration date. The result stays 0 when either the settings or the application is
            ' missing.
            Dim days As Double = 0.0

            If Not mPriceSettings Is Nothing And Not mApplication Is Nothing Then
                Dim numDays As Double = Models.Application.ApplicationModel.FxbRemoteCurrent.Calendar.CalendarDaysFractional(mApplication.GetServerTime, mPriceSettings.ExpirationDate, "", "")
                days = numDays
            End If

            Return days

        End Get
    End Property

    ''' <summary>
    ''' Returns true if the application was unable to get the option qoutes
    ''' If yes, then each option row will be empty.
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property noOfferThisExpiry() As Boolean
        Get

            ' Either of two conditions sets the flag: the last fetched quote reported NoData, or
            ' the settings exist but carry no volatility inputs.
            Dim noOffer As Boolean = False
            If Not mOptQuote Is Nothing Then
                If mOptQuote.Status = PriceDataStatus.NoData Then
                    noOffer = True
                End If
            End If

            ' The flag is true only when the EqualDelta, ATM, risk-reversal and butterfly settings
            ' are all exactly 0.0. A single nonzero value leaves the earlier quote-status result
            ' in place.
            If Not (mPriceSettings Is Nothing) _
                AndAlso mPriceSettings.SettingsData(SettingValueTypes.EqualDelta) = 0.0 And _
                            mPriceSettings.SettingsData(SettingValueTypes.OptionATM) = 0.0 And mPriceSettings.SettingsData(SettingValueTypes.OptionRR) = 0.0 And _
                            mPriceSettings.SettingsData(SettingValueTypes.OptionBF) = 0.0 Then
                noOffer = True
            End If

            Return noOffer

        End Get


    End Property

    Public ReadOnly Property IsOptionSupported() As Boolean
        Get
            Return Not noOfferThisExpiry
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Returns the contract's expiration date
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property ExpDate() As Date
        Get
            ' This reads the last fetched quote, not the settings. Live quotes have their
            ' expiration stamped in GetOptionQuote.
            Return mOptQuote.ExpirationDate
        End Get
    End Property

    Public ReadOnly Property strikeIncrement() As Double
        Get
            Return mStrikeInc
        End Get
    End Property

    Public ReadOnly Property SettingsEntryDate() As Date
        Get
            ' When no settings were resolved, 1/1/1900 is returned as a fixed placeholder date
            ' instead of Nothing.
            Return If(mPriceSettings?.EntryDate, #1/1/1900#)
        End Get
    End Property

    Public Sub New(ByRef app As PTApplication)
        ' Only the application is stored here. Tenor, prices and settings stay empty until
        ' Initialize runs.
        Me.mApplication = app
    End Sub

    Public Sub Initialize(ByVal tenor As String, ByRef companyPrices As ICompanyPrices, ByVal requestedDate As Date)
        mTenor = tenor
        mCompanyPrices = companyPrices
        ' Settings are resolved for requestedDate, so a historical date gives the settings in
        ' force on that day.
        mPriceSettings = mApplication.GetPricesSettings(companyPrices, tenor, requestedDate)

        If Not mPriceSettings Is Nothing Then
            mStrikeInc = mPriceSettings.SettingsData(SettingValueTypes.OptionStrikeIncrement)
        Else
            mStrikeInc = 0.0
        End If

    End Sub

    ''' <summary>
    ''' Returns true if strike > ATM strike
    ''' </summary>
    ''' <param name="strike"></param>
    ''' <param name="optionQuote"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AboveTheMoney(ByVal strike As Double, ByRef optionQuote As IOptionQuote) As Boolean
        ' A zero strike counts as "not above", and the underlying is never read. Otherwise the
        ' strike is compared with the mid of the underlying.
        If strike = 0 Then
            Return False
        Else
            Return (strike > optionQuote.UnderlyingValue(PriceValueTypes.pMid))
        End If

    End Function

    Public Function GetOptionValues(ByVal dblStrike As Double, ByRef dblAskValue As Double, ByRef dblBidValue As Double _
                , ByVal optType As fxbOptionType, ByVal Historical As Boolean, ByVal DateHistory As Date) As Boolean

        Dim blnStatus As Boolean = True

        If Not mCompanyPrices Is Nothing Then

            If dblStrike = 0 Then
                blnStatus = False
            ElseIf CLng(mStrikeInc * 100000) <> 0 AndAlso CLng(dblStrike * 100000) Mod CLng(mStrikeInc * 100000) <> 0 Then
                blnStatus = False
            Else
                ' Besides returning values, this replaces mOptQuote, which changes what
                ' noOfferThisExpiry and ExpDate report.
                mOptQuote = GetOptionQuote(optType, dblStrike, Historical, DateHistory)
                Try
                    ' Price reads can throw when the quote has no data. The Catch then sets both
                    ' outputs to -1 and returns False.
                    dblBidValue = mOptQuote.PriceData(PriceValueTypes.pBid)
                    dblAskValue = mOptQuote.PriceData(PriceValueTypes.pAsk)
                    ' In price-in-volatility mode, both sides are replaced with the trader
                    ' volatility from the first depth entry. This needs the concrete COptionQuote
                    ' type; a failed cast or empty depth also ends in the Catch.
                    If Main.Main.ptApplication.PriceInVol Then
                        dblAskValue = DirectCast(DirectCast(mOptQuote, COptionQuote).OptionDepth(PriceValueTypes.pAsk), List(Of COptionQuote.accountOptionDataCache))(0).volatility.Trader
                        dblBidValue = DirectCast(DirectCast(mOptQuote, COptionQuote).OptionDepth(PriceValueTypes.pBid), List(Of COptionQuote.accountOptionDataCache))(0).volatility.Trader
                    End If
                Catch ex As Exception
                    dblBidValue = -1
                    dblAskValue = -1

                    blnStatus = False
                End Try
            End If
        End If

        Return blnStatus
    End Function

    ''' <summary>
    ''' Same validation as the tenor-based overload, but the caller supplies the expiration date.
    ''' This overload never substitutes volatility for price.
    ''' </summary>
    Public Function GetOptionValues(ByVal dblStrike As Double, ByRef dblAskValue As Double, ByRef dblBidValue As Double _
                , ByVal optType As fxbOptionType, ByVal expirationDate As Date, ByVal Historical As Boolean, ByVal DateHistory As Date) As Boolean

        Dim blnStatus As Boolean = True

        If Not mCompanyPrices Is Nothing Then

            If dblStrike = 0 Then
                blnStatus = False
            ElseIf CLng(mStrikeInc * 100000) <> 0 AndAlso CLng(dblStrike * 100000) Mod CLng(mStrikeInc * 100000) <> 0 Then
                blnStatus = False
            Else
                mOptQuote = GetOptionQuote(optType, dblStrike, expirationDate, Historical, DateHistory)
                Try
                    dblBidValue = mOptQuote.PriceData(PriceValueTypes.pBid)
                    dblAskValue = mOptQuote.PriceData(PriceValueTypes.pAsk)

                Catch ex As Exception
                    dblBidValue = -1
                    dblAskValue = -1

                    blnStatus = False
                End Try
            End If
        End If

        Return blnStatus
    End Function

    ''' <summary>
    ''' Creates a new option quote range.
    ''' </summary>
    ''' <param name="optType">The option type (put or call)</param>
    ''' <returns>An updated option quote range</returns>
    ''' <remarks></remarks>
    Public Function newUpdatedOptionQuoteRange(ByVal optType As fxbOptionType, ByVal Historical As Boolean, ByVal DateHistory As Date) As IOptionQuoteRange
        Dim newIOptionQuoteRange As IOptionQuoteRange

        ' For live data, a tenor that parses as a date is passed as a date, and anything else is
        ' passed as the tenor string. Historical data instead resolves the expiration from the
        ' first settings model as of DateHistory.
        If Not Historical Then
            If IsDate(mTenor) Then
                newIOptionQuoteRange = Models.Application.ApplicationModel.FxbRemoteCurrent.GetOptionQuoteRange(mCompanyPrices.Prices.Symbol, CType(mTenor, Date), optType)
            Else
                newIOptionQuoteRange = Models.Application.ApplicationModel.FxbRemoteCurrent.GetOptionQuoteRange(mCompanyPrices.Prices.Symbol, mTenor, optType)
            End If
        Else
            Dim expirationDate As Date = mCompanyPrices.SettingsModels(0).PricesSettings(mTenor, DateHistory).ExpirationDate
            newIOptionQuoteRange = Models.Application.ApplicationModel.FxbRemoteCurrent.GetHistoryOptionQuoteRange(mCompanyPrices.Prices.Symbol, expirationDate, optType, DateHistory)
        End If

        ' A short 500 ms cache, so repeated reads within half a second reuse the fetched range.
        newIOptionQuoteRange.CacheTimeout_ms = 500

        Return newIOptionQuoteRange
    End Function

    ''' <summary>
    ''' Gets a single option quote
    ''' </summary>
    ''' <param name="optType">The option type (put or call)</param>
    ''' <param name="strike">The strike for this option quote.</param>
    ''' <returns>The requested option quote</returns>
    ''' <remarks></remarks>
    Public Function GetOptionQuote(ByVal optType As fxbOptionType, ByVal strike As Double,
                                   ByVal Historical As Boolean, ByVal DateHistory As Date) As IOptionQuote
        Dim expirationDate As Date
        ' A tenor that parses as a date is the expiration itself. Otherwise the first settings
        ' model maps the tenor to an expiration as of server time, or as of DateHistory for
        ' historical requests.
        If IsDate(mTenor) Then
            expirationDate = CDate(mTenor)
        Else
            Dim requestDate As Date = mApplication.bridgeTrader.ServerDateTime
            If Historical Then
                requestDate = DateHistory
            End If

            expirationDate = mCompanyPrices.SettingsModels(0).PricesSettings(mTenor, requestDate).ExpirationDate
        End If

        Return GetOptionQuote(optType, strike, expirationDate, Historical, DateHistory)
    End Function

    Public Function GetOptionQuote(ByVal optType As fxbOptionType, ByVal strike As Double, ByVal expirationDate As Date _
        , ByVal Historical As Boolean, ByVal DateHistory As Date) As IOptionQuote

        Dim optQuote As IOptionQuote

        If Historical = False Then
            optQuote = Models.Application.ApplicationModel.FxbRemoteCurrent.GetOptionQuote(mCompanyPrices.Prices.Symbol, expirationDate, optType, strike)
            ' Only live quotes get their expiration stamped. Historical quotes keep whatever
            ' expiration the source set.
            optQuote.ExpirationDate = expirationDate
        Else
            optQuote = Models.Application.ApplicationModel.FxbRemoteCurrent.GetHistoryOptionQuote(mCompanyPrices.Prices.Symbol, expirationDate, optType, strike, DateHistory)
        End If

        optQuote.CacheTimeout_ms = 500

        Return optQuote
    End Function

    ''' <summary>
    ''' Creates a collection of greeks indexed by the Greek enumeration
    ''' </summary>
    ''' <param name="optType"></param>
    ''' <param name="strike"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CreateGreekValuesCollection(ByVal optType As fxbOptionType, ByVal strike As Double, ByVal Historical As Boolean, ByVal DateHistory As Date) As Dictionary(Of PTGreek, Double)

        ' The dictionary is left empty when the probe below fails, so callers can treat Count = 0
        ' as "no quote". When the probe succeeds, every PTGreek value has an entry.
        Dim mGreekValues As New Dictionary(Of PTGreek, Double)
        Dim greek As PTGreek
        Dim value As Double
        Dim bError As Boolean = False
        ' Just use try catch to verify that an option greek exists

        mOptQuote = GetOptionQuote(optType, strike, Historical, DateHistory)

        ' Reading the bid acts as an existence check. Any exception means the quote has no data,
        ' and no greeks are read.
        Try
            mOptQuote.PriceData(PriceValueTypes.pBid)
        Catch ex As Exception
            bError = True
        End Try

        If Not bError Then
            For Each greek In System.Enum.GetValues(GetType(PTGreek))
                Select Case greek
                    Case PTGreek.delta
                        value = mOptQuote.GreekData(GreekValueTypes.delta)
                    Case PTGreek.gamma
                        value = mOptQuote.GreekData(GreekValueTypes.gamma)
                    Case PTGreek.psi
                        value = mOptQuote.GreekData(GreekValueTypes.psi)
                    Case PTGreek.rho
                        value = mOptQuote.GreekData(GreekValueTypes.rho)
                    Case PTGreek.theta
                        value = mOptQuote.GreekData(GreekValueTypes.theta)
                    Case PTGreek.vega
                        value = mOptQuote.GreekData(GreekValueTypes.vega)
                    Case PTGreek.volPercent
                        value = mOptQuote.OptionCalcData(OptionCalcValueTypes.calcVolatility)
                    Case Else
                        ' Unreachable for the current enum, but a value added to PTGreek without
                        ' its own case would be stored as 0.0.
                        value = 0.0

                End Select

                mGreekValues.Add(greek, value)

            Next
        End If

        Return mGreekValues

    End Function

    ''' <summary>
    ''' Maps each PTGreek to the library's greek type. volPercent has no greek counterpart, so it
    ''' falls into Case Else and becomes delta.
    ''' </summary>
    Private Function ConvertToFxGreekType(ByVal greekType As PTGreek) As IxroLor.GreekValueTypes

        Dim fxGreekType As IxroLor.GreekValueTypes

        Select Case greekType
            Case PTGreek.delta
                fxGreekType = GreekValueTypes.delta
            Case PTGreek.psi
                fxGreekType = GreekValueTypes.psi
            Case PTGreek.gamma
                fxGreekType = GreekValueTypes.gamma
            Case PTGreek.rho
                fxGreekType = GreekValueTypes.rho
            Case PTGreek.theta
                fxGreekType = GreekValueTypes.theta
            Case PTGreek.vega
                fxGreekType = GreekValueTypes.vega
            Case Else
                fxGreekType = GreekValueTypes.delta

        End Select

        Return fxGreekType

    End Function

End Class
End Namespace
