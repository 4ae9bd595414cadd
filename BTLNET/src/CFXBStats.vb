Partial Public Class CFXBStats

    ' The account type reported with each statistic: the base type, a person-type suffix, the
    ' separator and the person level, e.g. "live-dealer-L2".
    Public Const ACCOUNT_TYPE_DEMO As String = "demo"
    Public Const ACCOUNT_TYPE_NO_BANK As String = "live"
    Public Const ACCOUNT_TYPE_TRADER As String = "-trader"
    Public Const ACCOUNT_TYPE_DEALER As String = "-dealer"
    Public Const ACCOUNT_TYPE_DEALER_BROKER_CLIENT As String = "-dealer-client"
    Public Const ACCOUNT_TYPE_BROKERAGE As String = "-brokerage"
    Public Const ACCOUNT_TYPE_BROKER_CLIENT As String = "-broker-client"
    Public Const ACCOUNT_TYPE_INSTITUTIONAL As String = "-institutional"
    Public Const ACCOUNT_TYPE_LEVEL_SEPARATOR As String = "-L"

End Class
