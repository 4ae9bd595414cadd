' Keeps a per-session cache of account objects and reads the logged-in person's details from
' session XML. CBTAccounts creates each account the first time it is requested, under a lock. The
' new account is either a child of a cached account that already contains that number, or is built
' directly from the bridge trader it was given. CBTAccounts later searches those cached accounts
' for an open position by order number. CBTPerson holds only one parsed XML document;
' SetSessionXML must run before its properties are read, and each property then looks up one node
' in that document.
Imports BridgeTraderInterfaces

Public Class CBTAccounts
    Implements IBTAccounts

    ''' <summary>
    ''' Cache keyed by the requested account number; an entry is created once and then returned on
    ''' every later GetAccount call for the same key. Access goes through the collection's SyncRoot
    ''' lock.
    ''' </summary>
    Private thisbtaccounts As Dictionary(Of String, CBTAccount) = New Dictionary(Of String, CBTAccount)
    Private m_bridgetrader As IBridgeTrader

    Sub New(ByRef s As IBridgeTrader)
        m_bridgetrader = s
    End Sub

    ''' <summary>
    ''' Returns the cached account when present. Otherwise each cached account is asked whether it
    ''' contains the number, and a match produces a new account built with that account as parent.
    ''' The loop does not stop at the first match, so the last matching account in enumeration order
    ''' wins. With no match, the account is built from the bridge trader; either way it is cached
    ''' under the requested number.
    ''' </summary>
    Private Function btaccountsGetAccount(ByVal accountNumber As String) As BridgeTraderInterfaces.IBTAccount Implements BridgeTraderInterfaces.IBTAccounts.GetAccount
        ' Null, empty or whitespace-only numbers are rejected before the lock is taken.
        If IsNullOrWhiteSpace(accountNumber) Then Throw New Exception("Invalid account number.")

        SyncLock CType(thisbtaccounts, ICollection).SyncRoot
            Dim foundAccount As CBTAccount = Nothing
            If thisbtaccounts.TryGetValue(accountNumber, foundAccount) = False Then
                For Each ac As CBTAccount In thisbtaccounts.Values
                    If ac.ContainsAccount(accountNumber) Then
                        foundAccount = New CBTAccount(accountNumber, CType(ac, IBTAccount))
                    End If
                Next
                If foundAccount Is Nothing Then foundAccount = New CBTAccount(accountNumber, m_bridgetrader)
                thisbtaccounts(accountNumber) = foundAccount
            End If
            Return foundAccount
        End SyncLock
    End Function

    ''' <summary>
    ''' Each account is disposed in turn and any failure is swallowed so the remaining accounts are
    ''' still disposed; the cache is then emptied and the bridge trader reference dropped.
    ''' </summary>
    Private Sub IDisposable_Dispose() Implements IDisposable.Dispose
        For Each ac As IBTAccount In thisbtaccounts.Values
            Try
                CType(ac, IDisposable).Dispose()
            Catch
            End Try
        Next
        Me.thisbtaccounts.Clear()
        m_bridgetrader = Nothing
    End Sub

    ''' <summary>
    ''' Returns the open position from the first cached account that has one for this order number,
    ''' or Nothing when none does.
    ''' </summary>
    Public Function GetOpenPosition(ByVal orderNumber As String) As BridgeTraderInterfaces.IBTOpenPosition Implements BridgeTraderInterfaces.IBTAccounts.GetOpenPosition
        Dim Result As IBTOpenPosition = Nothing
        Dim accounts As List(Of CBTAccount)
        ' The values are copied under the lock so the search can call into accounts without
        ' holding it, and GetAccount can add entries meanwhile without disturbing the enumeration.
        SyncLock CType(thisbtaccounts, ICollection).SyncRoot
            accounts = New List(Of CBTAccount)(Me.thisbtaccounts.Values)
        End SyncLock
        For Each btaccount As IBTAccount In accounts
            ' Long.Parse throws on a null or non-numeric order number, so such input raises an
            ' exception rather than returning Nothing.
            If btaccount.OpenPosition(Long.Parse(orderNumber)) IsNot Nothing Then
                Result = btaccount.OpenPosition(Long.Parse(orderNumber))
                Exit For
            End If
        Next
        Return Result
    End Function

End Class

''' <summary>
''' The ProgId exposes the class to COM under that name.
''' </summary>
<System.Runtime.InteropServices.ProgId("BTLNET.CBTPerson")> _
Public Class CBTPerson
    Implements BridgeTraderInterfaces.IBridgeTraderPerson

    ''' <summary>
    ''' Parsed session document; Nothing until SetSessionXML runs, and replaced on each call.
    ''' </summary>
    Private myXmlDoc As System.Xml.XmlDocument

    Sub New()
    End Sub

    ''' <summary>
    ''' The document is replaced before parsing, so a failed load does not keep the previous
    ''' session. XML that fails to parse, or whose root element has no children, raises the
    ''' session XML error.
    ''' </summary>
    Friend Sub SetSessionXML(ByVal s As String)
        Dim hasError As Boolean
        Try
            myXmlDoc = New System.Xml.XmlDocument
            myXmlDoc.LoadXml(s)
            ' LoadXml throws when there is no root element, so only an empty root needs checking
            ' here.
            If myXmlDoc.DocumentElement.ChildNodes.Count = 0 Then
                hasError = True
            End If
        Catch
            hasError = True
        End Try
        If hasError Then
            Err.Raise(-2147211498, THISASSEMBLY, SESSIONXML_ERROR_DESCRIPTION)
        End If
    End Sub

    Private ReadOnly Property myBroker() As String Implements BridgeTraderInterfaces.IBridgeTraderPerson.Broker
        Get
            Return GetNodeText(myXmlDoc, NAME_BROKER)
        End Get
    End Property

    Private ReadOnly Property myClerk() As String Implements BridgeTraderInterfaces.IBridgeTraderPerson.Clerk
        Get
            Return GetNodeText(myXmlDoc, NAME_CLERK)
        End Get
    End Property

    Private ReadOnly Property myFee() As Double Implements BridgeTraderInterfaces.IBridgeTraderPerson.Fee
        Get
            Return GetNodeDouble(myXmlDoc, NAME_FEE, 0.0#)
        End Get
    End Property

    Private ReadOnly Property myFirstName() As String Implements BridgeTraderInterfaces.IBridgeTraderPerson.FirstName
        Get
            Return GetNodeText(myXmlDoc, NAME_FIRSTNAME)
        End Get
    End Property

    Private ReadOnly Property myLastName() As String Implements BridgeTraderInterfaces.IBridgeTraderPerson.LastName
        Get
            Return GetNodeText(myXmlDoc, NAME_LASTNAME)
        End Get
    End Property

    Private ReadOnly Property myMiddleName() As String Implements BridgeTraderInterfaces.IBridgeTraderPerson.MiddleName
        Get
            Return GetNodeText(myXmlDoc, NAME_MIDDLENAME)
        End Get
    End Property

    Private ReadOnly Property myOfficeNumber() As String Implements BridgeTraderInterfaces.IBridgeTraderPerson.OfficeNumber
        Get
            Return GetNodeText(myXmlDoc, NAME_OFFICENUMBER)
        End Get
    End Property

    Private ReadOnly Property myPersonLevel() As Integer Implements BridgeTraderInterfaces.IBridgeTraderPerson.PersonLevel
        Get
            Return GetNodeInteger(myXmlDoc, NAME_ATTRIBUTE_PERSONLEVEL, 0)
        End Get
    End Property

    Private ReadOnly Property myPersonNumber() As String Implements BridgeTraderInterfaces.IBridgeTraderPerson.PersonNumber
        Get
            Return GetNodeText(myXmlDoc, NAME_PERSONNUMBER)
        End Get
    End Property

    Private ReadOnly Property myPersonType() As BridgeTraderPersonTypes Implements BridgeTraderInterfaces.IBridgeTraderPerson.PersonType
        Get
            ' CType on an integer does not check that the value is a defined
            ' BridgeTraderPersonTypes member, so any number read passes through unchanged.
            Return CType(GetNodeInteger(myXmlDoc, NAME_ATTRIBUTE_PERSONTYPE, 0), BridgeTraderPersonTypes)
        End Get
    End Property

    Private ReadOnly Property mySuffix() As String Implements BridgeTraderInterfaces.IBridgeTraderPerson.Suffix
        Get
            Return GetNodeText(myXmlDoc, NAME_SUFFIX)
        End Get
    End Property

    Private ReadOnly Property myTitle() As String Implements BridgeTraderInterfaces.IBridgeTraderPerson.Title
        Get
            Return GetNodeText(myXmlDoc, NAME_TITLE)
        End Get
    End Property

    Private ReadOnly Property myIBridgeTraderPerson_EMail() As String Implements BridgeTraderInterfaces.IBridgeTraderPerson.Email
        Get
            Return GetNodeText(myXmlDoc, NAME_EMAIL)
        End Get
    End Property

End Class
