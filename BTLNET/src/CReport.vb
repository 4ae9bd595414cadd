' Wraps one report definition held in an XML node and turns it into a request against the
' BridgeTrader site. Init must run first, because the node and the session object are unset until
' then. GetReportResults calls GetQueryString, which checks DateCoverageAvailable, picks the
' person number and joins the delimited fields. The result is then sent by GET or POST, depending
' on the report's tag and servlet target. The interface members are private, so callers reach them
' through IReport.
Imports System.Xml
Imports BridgeTraderInterfaces

''' <summary>
''' The ProgId and the public parameterless constructor let COM clients create the object by name,
''' but Init is Friend, so only code in this assembly can make it usable.
''' </summary>
<System.Runtime.InteropServices.ProgId("BTLNET.CReport")> _
Public Class CReport
    Implements IReport

    Private mXmlNode As XmlNode
    Private mCBridgeTrader As IBridgeTrader

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Stores a reference to the caller's node, so later changes to that node, including those made
    ''' by SetHidden, show in every property read.
    ''' </summary>
    Friend Sub Init(ByRef reportNode As XmlNode, ByVal bridgeTrader As IBridgeTrader)
        mXmlNode = reportNode
        mCBridgeTrader = bridgeTrader
    End Sub

    Private ReadOnly Property AllowEnterPersonNumber() As Boolean Implements IReport.AllowEnterPersonNumber
        Get
            Return GetNodeBoolean(mXmlNode, XML_NODE_REPORT_ALLOW_ENTER_PERSON_NUMBER, False)
        End Get
    End Property

    Private ReadOnly Property DefaultPersonNumber() As String Implements IReport.DefaultPersonNumber
        Get
            ' Non-numeric text leaves lngValue at 0; numeric text outside the Short range makes
            ' CShort throw an OverflowException.
            Dim lngValue As Short
            Dim strValue As String
            Dim strRetVal As String = ""
            strValue = GetNodeText(mXmlNode, XML_NODE_REPORT_DEFAULT_PERSON_NUMBER, "")
            If IsNumeric(strValue) Then lngValue = CShort(strValue)
            ' The first match wins: a setting equal to the session's numeric person type returns
            ' its user ID, even when that setting is 2 or 3. For example, a setting of 2 for a
            ' session whose type is not 2 and not Office or Clerk returns OfficeNumber.
            If CInt(mCBridgeTrader.PersonType) = lngValue Then
                strRetVal = mCBridgeTrader.UserID
            ElseIf lngValue = 2 Then
                If mCBridgeTrader.PersonType = BridgeTraderPersonTypes.Office Or mCBridgeTrader.PersonType = BridgeTraderPersonTypes.Clerk Then
                    strRetVal = ""
                Else
                    strRetVal = mCBridgeTrader.OfficeNumber
                End If
            ElseIf lngValue = 3 Then
                strRetVal = XML_TRUE
            End If
            Return strRetVal
        End Get
    End Property

    Private ReadOnly Property Hidden() As Boolean Implements IReport.Hidden
        Get
            Return GetNodeBoolean(mXmlNode, XML_NODE_REPORT_HIDDEN, False)
        End Get
    End Property

    ''' <summary>
    ''' Writes XML_TRUE or XML_FALSE into the shared node, so Hidden read afterwards reflects the
    ''' change.
    ''' </summary>
    Private WriteOnly Property SetHidden() As Boolean
        Set(ByVal Value As Boolean)
            SetNodeText(mXmlNode, XML_NODE_REPORT_HIDDEN, CStr(IIf(Value, XML_TRUE, XML_FALSE)))
        End Set
    End Property

    Private ReadOnly Property ID() As String Implements IReport.ID
        Get
            Return GetNodeText(mXmlNode, XML_NODE_REPORT_ID, "")
        End Get
    End Property

    Private ReadOnly Property Name() As String Implements IReport.Name
        Get
            Return GetNodeText(mXmlNode, XML_NODE_REPORT_NAME, "")
        End Get
    End Property

    Private ReadOnly Property ServletTarget() As String Implements IReport.ServletTarget
        Get
            Return GetNodeText(mXmlNode, XML_NODE_REPORT_SERVLET_TARGET, "")
        End Get
    End Property

    Private Function DateCoverageAvailable(ByVal reportCoverage As BridgeTraderReportCoverages) As Boolean Implements IReport.DateCoverageAvailable
        Dim strDateCoverageValue As String = ""
        Select Case reportCoverage
            Case BridgeTraderReportCoverages.UserDateCoverageAvailable
                strDateCoverageValue = XML_NODE_REPORT_USER_DATE_COVERAGE
            Case BridgeTraderReportCoverages.OfficeDateCoverageAvailable
                strDateCoverageValue = XML_NODE_REPORT_OFFICE_DATE_COVERAGE
            Case BridgeTraderReportCoverages.CompanyDateCoverageAvailable
                strDateCoverageValue = XML_NODE_REPORT_COMPANY_DATE_COVERAGE
            Case BridgeTraderReportCoverages.EntireDateCoverageAvailable
                strDateCoverageValue = XML_NODE_REPORT_ENTIRE_DATE_COVERAGE
        End Select
        Return GetNodeBoolean(mXmlNode, strDateCoverageValue, False)
    End Function

    Private Function GetQueryString(ByVal reportCoverage As BridgeTraderReportCoverages, ByVal personNumber As String, ByVal dateRequested As Date) As String Implements IReport.GetQueryString
        Dim strQueryString As String
        ' Checked before any text is built, so an unavailable coverage raises an error rather than
        ' returning a partial query string.
        If Not DateCoverageAvailable(reportCoverage) Then
            Err.Raise(-2147211500, ERR_SOURCE, _
                      ERROR_DESCRIPTION_QUERY_STRING_NOT_CORRECT_FOR_DATA_RETRIVAL_ON_DISPLAY, _
                      HELP_FILE_NAME)
        End If
        strQueryString = QUERY_STRING_INDICATION + DATE_COVERAGE_CHOOSE
        Dim strAbbreviation As String = GetsReportDateCoverageAbbreviation(reportCoverage)
        strQueryString = strQueryString + DELIMIT_REPORT_TYPE + strAbbreviation
        strQueryString = strQueryString + DELIMIT_SESSION_ID + mCBridgeTrader.SessionID
        strQueryString = strQueryString + DELIMIT_ID + ID
        ' The caller's person number is kept only when the report allows entry and the value is
        ' non-empty; otherwise DefaultPersonNumber replaces it.
        If Not AllowEnterPersonNumber Then
            personNumber = DefaultPersonNumber
        ElseIf Len(personNumber) = 0 Then
            personNumber = DefaultPersonNumber
        End If
        strQueryString = strQueryString + DELIMIT_PERSON_NUMBER + personNumber

        ' Day, month and year are appended without padding, so the fifth day of the third month
        ' gives 5 and 3.
        strQueryString = strQueryString + DELIMIT_DAY + CStr(Day(dateRequested))

        strQueryString = strQueryString + DELIMIT_MONTH + CStr(Month(dateRequested))

        strQueryString = strQueryString + DELIMIT_YEAR + CStr(Year(dateRequested))

        strQueryString = strQueryString + DELIMIT_SERVLET_TARGET + ServletTarget

        Dim strTag As String = GetNodeText(mXmlNode, XML_NODE_REPORT_TAG, "")
        ' GetReportResults repeats this same tag and target test to choose its request path, so
        ' the two conditions must stay in step.
        If strTag.Length > 0 And Not ServletTarget.Equals(SERVLET_TARGET_COMMAND) Then
            strQueryString = strQueryString + DELIMIT_TAG + strTag
        End If
        ' Append the user identifier and the requested date
        strQueryString = strQueryString + DELIMIT_USER_PERSON_NUMBER + mCBridgeTrader.UserID
        strQueryString = strQueryString + DELIMIT_DATE_REQUESTED + ConvertBridgeTradeDateString(dateRequested)
        Return strQueryString

    End Function

    Private Function GetReportResults(ByVal reportCoverage As BridgeTraderReportCoverages, ByVal personNumber As String, ByVal dateRequested As Date) As String Implements IReport.GetReportResults
        Dim strURL As String
        Dim strRetVal As String
        Dim strQueryString As String = GetQueryString(reportCoverage, personNumber, dateRequested)
        strQueryString = strQueryString + DELIMIT_REPORT_VIEW + REPORT_VIEW
        Dim strTag As String = GetNodeText(mXmlNode, XML_NODE_REPORT_TAG, "")
        ' A direct cast to the concrete class, so an IBridgeTrader implemented by any other type
        ' throws InvalidCastException here.
        Dim objBridgeTrader As CBridgeTrader = CType(mCBridgeTrader, CBridgeTrader)
        ' Tagged reports go to SERVLET_BT_TRILLION_LINK with btlGetForScript; the rest go to
        ' SERVLET_BT_TRILLION_LINKB plus the servlet target with btlPostForScript, both with the
        ' report timeout.
        If strTag.Length > 0 And Not ServletTarget.Equals(SERVLET_TARGET_COMMAND) Then
            strRetVal = CBridgeTrader.GetWebPage(objBridgeTrader, mCBridgeTrader.SiteURL, SERVLET_BT_TRILLION_LINK, strQueryString, btlGetPost.btlGetForScript, mCBridgeTrader.TimeoutReports, "", True)
        Else
            strURL = SERVLET_BT_TRILLION_LINKB + ServletTarget
            strRetVal = CBridgeTrader.GetWebPage(objBridgeTrader, mCBridgeTrader.SiteURL, strURL, strQueryString, btlGetPost.btlPostForScript, mCBridgeTrader.TimeoutReports, "", True)
        End If
        Return strRetVal
    End Function
End Class
