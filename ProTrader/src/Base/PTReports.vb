Imports BridgeTraderInterfaces

Namespace Base
''' <summary>
''' The back office's reports as the report screen offers them: the categories of the broker link's
''' report list (IBridgeTrader.ReportCategories), each with its reports, and the address of a report
''' page. A category's id names the kind of person its reports are about, numbered as person types
''' are: 0 the administrator (dealer), 1 customers, 2 offices, 3 office clerks, 4 the broker's
''' traders (admin employees).
''' </summary>
Public Class PTReports

    Private ReadOnly mBridgeTrader As IBridgeTrader

    Public Sub New(ByVal bt As IBridgeTrader)
        mBridgeTrader = bt
    End Sub

    ''' <summary>The categories of the report list, in its order (read anew, so a change of language shows).</summary>
    Public ReadOnly Property categories() As List(Of PTReportCategory)
        Get
            Dim list As New List(Of PTReportCategory)
            Dim cats As IReportCategoryCollection = mBridgeTrader.ReportCategories
            If cats IsNot Nothing Then
                For i As Integer = 1 To cats.Count()
                    list.Add(New PTReportCategory(cats(i)))
                Next
            End If
            Return list
        End Get
    End Property

    ''' <summary>The category of the id, or Nothing.</summary>
    Public Function GetCategory(ByVal id As String) As PTReportCategory
        Return categories.Find(Function(c) c.id = id)
    End Function

    ''' <summary>
    ''' The address of the report page for the request: the report servlet of the site with the
    ''' report's query (coverage, person, date) in HTML view. Current asks for the report as of the
    ''' server's time now, Close for the close of the date given.
    ''' </summary>
    Public Function GetQueryString(ByVal categoryId As String, ByVal reportId As String, ByVal person As String, ByVal coverage As BridgeTraderReportCoverages, ByVal isClose As Boolean, ByVal dateRequested As Date) As String
        Dim report As PTReport = GetCategory(categoryId).GetReport(reportId)
        Dim requested As Date = If(isClose, dateRequested, mBridgeTrader.ServerDateTime())
        Return mBridgeTrader.SiteURL.TrimEnd("/"c) & "/" & BTLNET.SERVLET_BT_TRILLION_LINK & "?" &
               report.report.GetQueryString(coverage, person, requested) & BTLNET.DELIMIT_REPORT_VIEW & BTLNET.REPORT_VIEW
    End Function

    ''' <summary>A category of reports and the kind of person they are about (see PTReports).</summary>
    Public Class PTReportCategory

        Private ReadOnly mCategory As IReportCategory

        Public Sub New(ByVal category As IReportCategory)
            mCategory = category
        End Sub

        Public ReadOnly Property id() As String
            Get
                Return mCategory.ID
            End Get
        End Property

        Public ReadOnly Property name() As String
            Get
                Return mCategory.Name
            End Get
        End Property

        ''' <summary>True when every report of the category is hidden.</summary>
        Public ReadOnly Property hidden() As Boolean
            Get
                Return mCategory.Hidden
            End Get
        End Property

        Public ReadOnly Property reports() As List(Of PTReport)
            Get
                Dim list As New List(Of PTReport)
                Dim col As IReportCollection = mCategory.Reports
                For i As Integer = 1 To col.Count()
                    list.Add(New PTReport(col(i)))
                Next
                Return list
            End Get
        End Property

        ''' <summary>The report of the id, or Nothing.</summary>
        Public Function GetReport(ByVal id As String) As PTReport
            Return reports.Find(Function(r) r.id = id)
        End Function

        ''' <summary>The kind of person the reports are about: the category's id as a person type.</summary>
        Public ReadOnly Property personType() As BridgeTraderPersonTypes
            Get
                Dim n As Integer
                If Integer.TryParse(id, n) Then Return CType(n, BridgeTraderPersonTypes)
                Return BridgeTraderPersonTypes.Customer
            End Get
        End Property

        Public ReadOnly Property isAdmin() As Boolean
            Get
                Return personType = BridgeTraderPersonTypes.PersonTypeAdministrator
            End Get
        End Property

        Public ReadOnly Property isAdminEmployee() As Boolean
            Get
                Return personType = BridgeTraderPersonTypes.Trader
            End Get
        End Property

        Public ReadOnly Property isOffice() As Boolean
            Get
                Return personType = BridgeTraderPersonTypes.Office
            End Get
        End Property

        Public ReadOnly Property isOfficeEmployee() As Boolean
            Get
                Return personType = BridgeTraderPersonTypes.Clerk
            End Get
        End Property

        Public ReadOnly Property isCustomer() As Boolean
            Get
                Return personType = BridgeTraderPersonTypes.Customer OrElse personType = BridgeTraderPersonTypes.BrokerCustomer
            End Get
        End Property

    End Class

    ''' <summary>A report of the list: who it is for by default, whether another person may be entered, its coverages.</summary>
    Public Class PTReport

        Friend ReadOnly report As IReport

        Public Sub New(ByVal report As IReport)
            Me.report = report
        End Sub

        Public ReadOnly Property id() As String
            Get
                Return report.ID
            End Get
        End Property

        Public ReadOnly Property name() As String
            Get
                Return report.Name
            End Get
        End Property

        Public ReadOnly Property hidden() As Boolean
            Get
                Return report.Hidden
            End Get
        End Property

        Public ReadOnly Property defaultPersonNumber() As String
            Get
                Return report.DefaultPersonNumber
            End Get
        End Property

        Public ReadOnly Property allowEnterPersonNumber() As Boolean
            Get
                Return report.AllowEnterPersonNumber
            End Get
        End Property

        ''' <summary>Date to date (the report list's dtd_coverage).</summary>
        Public ReadOnly Property enableDTD() As Boolean
            Get
                Return report.DateCoverageAvailable(BridgeTraderReportCoverages.TODAY)
            End Get
        End Property

        Public ReadOnly Property enableMTD() As Boolean
            Get
                Return report.DateCoverageAvailable(BridgeTraderReportCoverages.MONTH)
            End Get
        End Property

        Public ReadOnly Property enableYTD() As Boolean
            Get
                Return report.DateCoverageAvailable(BridgeTraderReportCoverages.YEAR)
            End Get
        End Property

        Public ReadOnly Property enableITD() As Boolean
            Get
                Return report.DateCoverageAvailable(BridgeTraderReportCoverages.ITD)
            End Get
        End Property

    End Class

End Class
End Namespace
