' Holds a trading client's session settings and identity. The constructor loads the calendar,
' hooks its reload event and creates the remoting client, then SetDefaultValues resets strings,
' XML documents, report categories and locales to a single en-US entry. Most IBridgeTrader
' properties read the current m_xml settings document through the GetNode helpers, with a default
' per setting, so they reflect whichever document is loaded. The client ID is built lazily from
' Win32 volume calls on the system drive and then cached. The main assembly (the entry assembly,
' or else this one) supplies both the version and the per-user data folder name.
Imports System.IO
Imports System.Threading
Imports BridgeTraderInterfaces
Imports ElsymLogger

<System.Runtime.InteropServices.ProgId("BTLNET.CBridgeTrader")>
Public Partial Class CBridgeTrader
    Implements System.IDisposable
    Implements IBridgeTrader
    Implements IBTConnector

    REM Local constants
    Private Const LocaleDefLocaleCode As String = "en"
    Private Const LocaleDefCountry As String = "US"

    REM Local variables

    Private m_xml As System.Xml.XmlDocument
    Private m_xmlDownload As System.Xml.XmlDocument

    Private m_revisionAndSupportNumber As String
    Private m_appName As String
    Private m_appPrefix As String
    Private m_clientID As String
    Private m_heartbeat As Integer
    Private m_initialized As Boolean
    Private m_reportCatCol As IReportCategoryCollection
    Private m_minimumInterval As Integer
    Private m_MinimumServerVersion As String

    Private m_callFromVB6 As String

    Private m_bridgeTraderLocales() As IBridgeTraderLocale
    Private m_currentLocale As IBridgeTraderLocale

    Private bt_logger As ThreadLogger

    Private WithEvents m_btRemote As BTRemotingClient

    Private m_symbolCollection As IxroLor.ISymbolCollection
    Private m_pricesRemote As IxroLor.IMelneVioRemote2
    Private m_bridgeTraderAccounts As IBTAccounts
    ''' <summary>
    ''' Starts as this object itself, so connector calls go to this class until sBTC or the
    ''' BTConnector property swaps in another IBTConnector.
    ''' </summary>
    Private m_btConnector As IBTConnector = Me

    Private m_bSaveSettings As Boolean = False
    Private m_exeVersion As System.Version
    Private m_appStats As CFXBStats
    Private m_appDataPath As String
    Private m_calendar As IxroLor.IFXCalendar
    Private m_paramInjection As Dictionary(Of InjectedParameter, Object)
    Public _asisms As Boolean = False
    Private Const KiloByte As Integer = 1024

    Private m_waitHandles As New Dictionary(Of Guid, AutoResetEvent)
    Private m_orders As New Dictionary(Of Guid, IOrders)

    ''' <summary>
    ''' Constructor with calendar parameter from a .NET client.
    ''' </summary>
    Public Sub New(ByRef fxCalendar As IxroLor.IFXCalendar)
        ' These values and m_calendar are set outside SetDefaultValues, which never touches them,
        ' so they also survive any later reset.
        m_heartbeat = 60000
        m_minimumInterval = 600000
        m_MinimumServerVersion = DefaultMinimumServerVersion
        m_calendar = fxCalendar
        REM Load the calendar and reload it whenever its days are reloaded.
        GetAndApplyCalendar()
        ' The handler is added after the first direct load, so that load runs once here. CType
        ' throws InvalidCastException if Calendar is not an MelneVio.CFXCalendar.
        AddHandler CType(Calendar, MelneVio.CFXCalendar).FXDays.DaysReloaded, AddressOf GetAndApplyCalendar
        REM Work with the remoting channel.
        m_btRemote = New BTRemotingClient(Me)
        REM Initialize variables.
        SetDefaultValues(True)
    End Sub

    ''' <summary>
    ''' Returns the instance to its unloaded state: identity strings become empty, cached version
    ''' and settings documents become Nothing, and report categories and locales are rebuilt. Fields
    ''' cleared here, such as m_clientID and m_exeVersion, are recomputed lazily on next access.
    ''' </summary>
    Private Sub SetDefaultValues(ByVal initStats As Boolean)
        Dim locale As IBridgeTraderLocale
        m_appPrefix = ""
        m_appName = ""
        m_revisionAndSupportNumber = ""
        m_callFromVB6 = ""
        m_clientID = ""
        m_appDataPath = ""
        m_exeVersion = Nothing
        m_xml = Nothing
        m_xmlDownload = Nothing
        m_reportCatCol = New CReportCatCol
        REM Default locale
        locale = New CLocale
        locale.Country = LocaleDefCountry
        locale.Language = LocaleDefLocaleCode
        ' A fresh one-element array drops any locales added earlier, and the current locale points
        ' at that same single element.
        m_bridgeTraderLocales = New IBridgeTraderLocale(0) {}
        m_bridgeTraderLocales(0) = locale
        m_currentLocale = locale
        ' Passing False keeps the existing stats object across a reset; the constructor passes
        ' True, so a stats object exists once construction finishes.
        If initStats Then
            m_appStats = New CFXBStats(Me)
        End If
        ' Every reset ends with the instance marked uninitialized.
        SetInitialized(False)
    End Sub

    Friend Property BTConnector As IBTConnector
        Get
            Return m_btConnector
        End Get
        Set(value As IBTConnector)
            m_btConnector = value
        End Set
    End Property

    ''' <summary>
    ''' Public way to replace the connector, since the BTConnector property is Friend and cannot be
    ''' reached from outside the assembly.
    ''' </summary>
    Public Sub sBTC(ByRef btConn As IBTConnector)
        Me.BTConnector = btConn
    End Sub

    ''' <summary>
    ''' Discards all categories and leaves a new empty collection, the same kind SetDefaultValues
    ''' creates.
    ''' </summary>
    Private Sub ReportCategoryCollection_FixConstructor()
        REM Make a new empty report category collection
        m_reportCatCol = New CReportCatCol

    End Sub

    Private ReadOnly Property AppPrefix() As String Implements IBridgeTrader.AppPrefix
        Get
            Return m_appPrefix
        End Get
    End Property

    Public ReadOnly Property ClientID() As String
        Get
            ' Computed only while the cached ID is Nothing or empty, so the Win32 calls run once
            ' per reset.
            If m_clientID Is Nothing OrElse m_clientID.Length = 0 Then
                REM Obtain stable Client ID using the serial number and the size
                REM of the system volume.
                Dim serial As Integer = 0, freeCode As ULong = 0
                Try
                    ' The drive letter is the first character of the system directory. For
                    ' example, "C:\Windows\system32" gives "C", and serial 12345 with size 500
                    ' gives the ID "12345-500".
                    serial = GetVolumeSerialNumber((Environment.SystemDirectory & "/").Substring(0, 1))
                    freeCode = GetVolumeFree((Environment.SystemDirectory & "/").Substring(0, 1))
                    m_clientID = serial.ToString + "-" + freeCode.ToString
                Catch ex As Exception
                    ' The message carries whatever serial and size were read before the failure,
                    ' with 0 for any step not reached.
                    Throw New Exception("Could not retrieve physical ID of the system drive (" + serial.ToString + " + " + freeCode.ToString + "). " + _
                                        "Please make sure the software is not launched from a network drive.", ex)
                End Try
            End If
            Return m_clientID
        End Get
    End Property

    REM Get the serial number of the volume.
    <System.Runtime.InteropServices.DllImport("kernel32.dll", EntryPoint:="GetVolumeInformation", CharSet:=System.Runtime.InteropServices.CharSet.Auto, SetLastError:=True)> _
    Private Shared Sub GetVolumeInformation(ByVal lpRootPathName As String, ByVal lpVolumeNameBuffer As System.Text.StringBuilder, ByVal nVolumeNameSize As Integer, ByRef lpVolumeSerialNumber As Integer, ByRef lpMaximumComponentLength As UInt32, ByRef lpFileSystemFlags As UInt32, ByVal lpFileSystemNameBuffer As System.Text.StringBuilder, ByVal nFileSystemNameSize As Integer)

    End Sub

    REM Get the size of the drive
    <System.Runtime.InteropServices.DllImportAttribute("kernel32.dll")> _
    Private Shared Function GetDiskFreeSpaceEx( _
        ByVal lpDirectoryName As String, _
        ByRef lpFreeBytesAvailable As UInt64, _
        ByRef lpTotalNumberOfBytes As UInt64, _
        ByRef lpTotalNumberOfFreeBytes As UInt64) _
            As Boolean

    End Function

    ''' <summary>
    ''' The Sub declaration discards the API's success flag, so cn stays 0 if the call fails. Only
    ''' the serial is returned; the name and file-system buffers are scratch space.
    ''' </summary>
    Private Function GetVolumeSerialNumber(ByVal s As String) As Integer
        Dim b1 As New Text.StringBuilder(300)
        Dim b3 As New Text.StringBuilder(300)
        Dim cn As Integer
        Dim mc, fc As UInt32
        GetVolumeInformation(s + ":\", b1, b1.Capacity, cn, mc, fc, b3, b3.Capacity)
        Return cn
    End Function

    ''' <summary>
    ''' Returns the volume's total byte count rather than its free count, so this part of the client
    ''' ID does not change as files come and go. It is 0 if the call fails.
    ''' </summary>
    Private Function GetVolumeFree(ByVal S As String) As UInt64
        Dim fb As UInt64, ta As UInt64, fc As UInt64
        GetDiskFreeSpaceEx(S + ":", fb, ta, fc)
        Return ta
    End Function

    ''' <summary>
    ''' When the library is loaded by an unmanaged or COM host, there is no managed entry assembly,
    ''' so this library's own assembly is used instead.
    ''' </summary>
    Private Function GetMainAssembly() As Reflection.Assembly
        Dim b As System.Reflection.Assembly = Reflection.Assembly.GetEntryAssembly()
        If b Is Nothing Then
            REM stays on us for dll
            b = Reflection.Assembly.GetExecutingAssembly()
        End If
        Return b
    End Function

    REM Folder of the main assembly under the user's application data folder.
    Friend Function AppDataPath() As String
        Dim s As String = ""
        Dim a As System.Reflection.Assembly = GetMainAssembly()
        If a IsNot Nothing Then
            ' The folder is named after the main assembly's file, without its extension. For
            ' example, a CodeBase ending in "Trader.exe" gives the roaming application data folder
            ' plus "\Trader\", including the trailing separator.
            s = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) + Path.DirectorySeparatorChar + System.IO.Path.GetFileNameWithoutExtension(a.CodeBase) + Path.DirectorySeparatorChar
        End If
        Return s
    End Function

    Public ReadOnly Property ExeVersion() As System.Version
        Get
            REM not necessarily only the EXE but the main assembly
            If Me.m_exeVersion Is Nothing Then
                ' Cached after the first read; SetDefaultValues sets it back to Nothing, so it is
                ' read again after a reset.
                Me.m_exeVersion = GetMainAssembly.GetName.Version
            End If
            Return Me.m_exeVersion
        End Get
    End Property

    Public ReadOnly Property AppName() As String Implements IBridgeTrader.AppName
        Get
            Return m_appName
        End Get
    End Property

    ''' <summary>
    ''' Properties from here on read the current m_xml document. After SetDefaultValues it is
    ''' Nothing until settings are loaded again, so their values depend on how the GetNode helpers
    ''' treat a missing document.
    ''' </summary>
    Private ReadOnly Property BaseCurrency() As String Implements IBridgeTrader.BaseCurrency
        Get
            Return GetNodeText(m_xml, SettingAccountBaseCurrency)
        End Get
    End Property

    Private ReadOnly Property CanViewPremiumCharts() As Boolean Implements IBridgeTrader.CanViewPremiumCharts
        Get
            ' Len returns 0 for Nothing, so a missing URL setting gives False just like an empty
            ' one.
            If Len(PremiumChartsDownloadURL) > 0 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Private ReadOnly Property GroupNumber() As Integer Implements IBridgeTrader.GroupNumber
        Get
            Return GetNodeInteger(m_xml, SettingAccountsGroupNumber)
        End Get
    End Property

    Private ReadOnly Property CanGroupTrade() As Boolean Implements IBridgeTrader.CanGroupTrade
        Get
            Return GetNodeBoolean(m_xml, SettingFeaturesGroupTrade)
        End Get
    End Property

    Private ReadOnly Property CanOverrideCommission() As Boolean Implements IBridgeTrader.CanOverrideCommission
        Get
            Return GetNodeBoolean(m_xml, SettingFeaturesOverrideCommissionForOrderEntry)
        End Get
    End Property

    Private ReadOnly Property CanTradeCash() As Boolean Implements IBridgeTrader.CanTradeCash
        Get
            ' Needs both the cash-trading feature flag and the dealer trader type. Any other path
            ' leaves the getter without a Return, which yields the Boolean default False.
            If GetNodeBoolean(m_xml, SettingFeaturesTradeCash) Then
                If Me.TraderType = BridgeTraderTraderTypes.TraderTypeDealer Then
                    Return True
                End If
            End If
        End Get
    End Property

    Private ReadOnly Property CanTradeForOthers() As Boolean Implements IBridgeTrader.CanTradeForOthers
        Get
            ' True only for an administrator when the cash-trading feature flag is set; otherwise
            ' the getter falls through to False.
            If GetNodeBoolean(m_xml, SettingFeaturesTradeCash) Then
                If Me.PersonType = BridgeTraderPersonTypes.PersonTypeAdministrator Then
                    Return True
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Only the EnumEvSharesCurrency code gets 0 decimals. Any other code, including an empty
    ''' string or Nothing, gets 2.
    ''' </summary>
    Friend Function GetCurrencyDecimals(ByVal s As String) As Integer
        If s = EnumEvSharesCurrency Then
            Return 0
        End If
        Return 2
    End Function

    Private ReadOnly Property CanTradeOptions() As Boolean Implements IBridgeTrader.CanTradeOptions
        Get
            ' Needs both the options feature flag and the equity trader type; otherwise the getter
            ' falls through to False.
            If GetNodeBoolean(m_xml, SettingFeaturesTradeOptions) Then
                If Me.TraderType = BridgeTraderTraderTypes.TraderTypeEquity Then
                    Return True
                End If
            End If
        End Get
    End Property

    Private ReadOnly Property CashRoundingLength() As Integer Implements IBridgeTrader.CashRoundingLength
        Get
            REM Return default value zero for non-cash countries.
            Return GetNodeInteger(m_xml, SettingAccountCashTradeRounding, 0)
        End Get
    End Property

    Private ReadOnly Property CompanyID() As Integer Implements IBridgeTrader.CompanyID
        Get
            REM Return code of a non-existing company if not defined.
            Return GetNodeInteger(m_xml, SettingAccountsCompanyID, -99)
        End Get
    End Property

    Private ReadOnly Property CurrentLocale() As IBridgeTraderLocale Implements IBridgeTrader.CurrentLocale
        Get
            Return m_currentLocale
        End Get
    End Property

    Private ReadOnly Property DisableOpenSellOptions() As Boolean Implements IBridgeTrader.DisableOpenSellOptions
        Get
            Return GetNodeBoolean(m_xml, SettingFeaturesDisableOpenSellOptions)
        End Get
    End Property

    Private ReadOnly Property IsDealer() As Boolean Implements IBridgeTrader.IsDealer
        Get
            Return GetNodeBoolean(m_xml, SettingFeaturesDealer)
        End Get
    End Property

    Public ReadOnly Property IsDemo As Boolean Implements IBridgeTrader.IsDemo
        Get
            Return GetNodeBoolean(m_xml, SettingAccountIsDemo)
        End Get
    End Property

    Private ReadOnly Property MarginPercentMaintenance() As Double Implements IBridgeTrader.MarginPercentMaintenance
        Get
            Return GetNodeDouble(m_xml, SettingAccountMarginPercentMaintenance)
        End Get
    End Property

    Private ReadOnly Property MarginPercentMinimum() As Double Implements IBridgeTrader.MarginPercentMinimum
        Get
            Return GetNodeDouble(m_xml, SettingAccountMarginPercentMinimum)
        End Get
    End Property

    Private ReadOnly Property MaxCommission() As Double Implements IBridgeTrader.MaxCommission
        Get
            Return GetNodeDouble(m_xml, SettingAccountsMaxCommission)
        End Get
    End Property

    Private ReadOnly Property MaxOrderQuantity() As Integer Implements IBridgeTrader.MaxOrderQuantity
        Get
            REM Return zero if not defined.
            Return GetNodeInteger(m_xml, SettingAccountsMaxOrderQuantity)
        End Get
    End Property

    ''' <summary>
    ''' A plain read/write pass-through, seeded by the constructor with DefaultMinimumServerVersion.
    ''' </summary>
    Private Property MinimumServerVersion() As String Implements IBridgeTrader.MinimumServerVersion
        Get
            Return m_MinimumServerVersion
        End Get
        Set(value As String)
            m_MinimumServerVersion = value
        End Set
    End Property

    Private ReadOnly Property OfficeNumber() As String Implements IBridgeTrader.OfficeNumber
        Get
            Return GetNodeText(m_xml, SettingAccountOfficeNumber)
        End Get
    End Property

    Private ReadOnly Property PersonLevel() As Integer Implements IBridgeTrader.PersonLevel
        Get
            ' Taken from the report category level setting; no separate person-level setting is
            ' read.
            Return GetNodeInteger(m_xml, SettingAccountsReportCategoryLevel)
        End Get
    End Property

    Private ReadOnly Property PersonType() As BridgeTraderPersonTypes Implements IBridgeTrader.PersonType
        Get
            ' The stored integer is cast straight to the enum with no range check, so a value with
            ' no matching member is passed on unchanged.
            Return CType(GetNodeInteger(m_xml, SettingAccountsPersonType), BridgeTraderPersonTypes)
        End Get
    End Property

    Private ReadOnly Property PremiumChartsDownloadURL() As String Implements IBridgeTrader.PremiumChartsDownloadURL
        Get
            Return GetNodeText(m_xml, SettingPremiumChartsDownloadURL)
        End Get
    End Property

    Private ReadOnly Property PremiumChartsLogin() As String Implements IBridgeTrader.PremiumChartsLogin
        Get
            Return GetNodeText(m_xml, SettingPremiumChartsLogin)
        End Get
    End Property

    ''' <summary>
    ''' Returned exactly as stored in the settings document, without any conversion in this class.
    ''' </summary>
    Private ReadOnly Property PremiumChartsPassword() As String Implements IBridgeTrader.PremiumChartsPassword
        Get
            Return GetNodeText(m_xml, SettingPremiumChartsPassword)
        End Get
    End Property
End Class
