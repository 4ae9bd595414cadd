Imports System.Runtime.Serialization

<Serializable(), DataContractAttribute()> Public Class CFXDay
    <DataMemberAttribute(Name:="d", EmitDefaultValue:=False)> Public Day As DateTime
    <DataMemberAttribute(Name:="c", EmitDefaultValue:=False)> Public Currency As String
    <DataMemberAttribute(Name:="hn", EmitDefaultValue:=False)> Public HolidayName As String 'Name of the holiday
    <DataMemberAttribute(Name:="h", EmitDefaultValue:=False)> Public IsHoliday As Boolean
    ''' <summary>
    ''' Always written, so an explicit weight of 0 survives a round trip instead of reverting to
    ''' unset.
    ''' </summary>
    <DataMemberAttribute(Name:="vw")> Private m_volWeight As Double 'weight during vol calulation over multiple days
    'VolWeightModifier is a multiplier on the standard weight of a day (1) - e.g. -0.1 on a 1 will result in day weighting of 0.9
    <DataMemberAttribute(Name:="vwm", EmitDefaultValue:=False)> Private m_addVolWeight As Double 'weight modifier during vol calulation over multiple days
    ''' <summary>
    ''' Not a data member, so data contract deserialization leaves it False.
    ''' </summary>
    Private m_stored As Boolean

    'Not sure more than one of all the various Initialisation blocks are necessary but defence is
    'implemented early in the build process and has never been eliminated.
    <System.Runtime.Serialization.OnDeserializing()> Private Sub FXDayInitialisation(ByVal context As StreamingContext)
        ' The serializer runs no constructor, and hn, h and vwm are left out when default, so this
        ' restores their defaults and the -999 unset marker first.
        Initialisation()
    End Sub
    Private Sub Initialisation()
        HolidayName = ""
        IsHoliday = False
        m_volWeight = -999
        m_addVolWeight = 0
    End Sub

    Public Sub New(ByVal dayInput As Date, ByVal currencyInput As String, ByVal holidayNameInput As String, ByVal IsHolidayInput As Boolean)
        'Weight off a standard day of 1 adders to these are applied to the normal decay weight closer to the
        'spot date (0 going out). So weighted days = days + WeightAdjust Sum of.
        'Hence the variance weight which is equivalent to a day, is less than 1
        Me.New(dayInput, currencyInput, holidayNameInput, IsHolidayInput, -999, 0)
    End Sub

    Public Sub New(ByVal newFXDay As CFXDay)
        ' Passes the raw field rather than VolWeight so an unset -999 stays unset in the copy and
        ' still follows GoodBusinessDay.
        Me.New(newFXDay.Day, newFXDay.Currency, newFXDay.HolidayName, newFXDay.IsHoliday, newFXDay.m_volWeight, newFXDay.VolWeightModifier)
        ' The chained constructor resets Stored to False, so it is copied afterwards.
        Stored = newFXDay.Stored
    End Sub

    Public Sub New(ByVal dayInput As Date, ByVal currencyInput As String, ByVal holidayNameInput As String, ByVal IsHolidayInput As Boolean, ByVal VarianceWeight As Double, ByVal AdditionToVarianceWight As Double)
        'Weight off a standard day of 1 adders to these are applied to the normal decay weight closer to the
        'spot date (0 going out). So weighted days = days + WeightAdjust Sum of.
        'Hence the variance weight which is equivalent to a day, is less than 1
        'VariantWeight can be set bzero, if the new data added is not a day in the normal sense thing of holiday 
        'closed days which IR contracts which use 365 counts - or rollover that of, as long as the day counting holidays and 365
        'count has been genuine days then spot date will change.

        Me.m_stored = False

        Initialisation()
        Day = dayInput
        Currency = currencyInput
        HolidayName = holidayNameInput
        IsHoliday = IsHolidayInput
        m_volWeight = VarianceWeight
        m_addVolWeight = AdditionToVarianceWight
    End Sub

    Public Property VolWeightModifier() As Double
        Get
            Return m_addVolWeight
        End Get
        Set(ByVal value As Double)
            m_addVolWeight = value
        End Set
    End Property
    ''' <summary>
    ''' Any stored weight at or below -998 counts as unset, so VolWeight returns 1 for a good
    ''' business day and 0 otherwise; an explicit 0 or any value above -998 is returned as stored.
    ''' </summary>
    Public Property VolWeight() As Double
        Get
            'if its good business day then the WeightAdjust accumulated during HoliDayExclusion calib - 
            'WeightAdjust will also be used for a holiday anly if its not subsequently recalib
            If m_volWeight <= -998 Then Return If(GoodBusinessDay, 1, 0)

            Return m_volWeight
        End Get
        Set(ByVal Value As Double)
            m_volWeight = Value
        End Set
    End Property
    Public ReadOnly Property GoodBusinessDay() As Boolean
        Get
            Dim bool As Boolean = False
            ' Saturday and Sunday are never good business days, whatever IsHoliday says.
            If Not (IsHoliday) And Not (Day.DayOfWeek = DayOfWeek.Saturday) And Not (Day.DayOfWeek = DayOfWeek.Sunday) Then bool = True
            Return bool
        End Get
    End Property

    Public Property Stored() As Boolean
        Get
            Return m_stored
        End Get
        Set(ByVal value As Boolean)
            m_stored = value
        End Set
    End Property
End Class
