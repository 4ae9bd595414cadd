' Builds a two-level report catalogue from the XML returned by the trader's connector: categories
' keyed by group ID, each holding reports keyed by report ID. RafraichirAsync runs Rafraichir
' through a delegate. RafraichirCallBack then logs completion and clears the stored delegate and
' handle, and AttendreRafraichirAsync blocks on that handle while a refresh is pending. Rafraichir
' passes each XML node to its category's CReportCol, which creates and initialises a CReport.
' Callers read the result through the interfaces, by position or key.
Imports BridgeTraderInterfaces
Imports System.Xml
Imports ElsymLogger

''' <summary>
''' Collection de categories de rapports
''' </summary>
<System.Runtime.InteropServices.ProgId("BTLNET.CReportCatCol")> _
Public Class CReportCatCol
    Implements BridgeTraderInterfaces.IReportCategoryCollection

    ''' <summary>
    ''' Categories keyed by group attribute; replaced wholesale at each refresh.
    ''' </summary>
    Private pReportCats As New Collection

    ''' <summary>
    ''' Rafraichissement des rapports à partir de la collection d'insts et CBridgeTrader
    ''' en asynchrone
    ''' </summary>
    Friend Sub RafraichirAsync(ByRef bt As BridgeTraderInterfaces.IBridgeTrader)
        dlg = New RafraichirDeleg(AddressOf Rafraichir)
        ' The trader is passed both as argument and as async state so the callback can log through
        ' it.
        ar = dlg.BeginInvoke(bt, AddressOf RafraichirCallBack, bt)
    End Sub
    Private Delegate Sub RafraichirDeleg(ByRef bt As BridgeTraderInterfaces.IBridgeTrader)
    Dim dlg As RafraichirDeleg
    Dim ar As IAsyncResult
    Friend Sub AttendreRafraichirAsync()
        Dim d As RafraichirDeleg = dlg
        Dim a As IAsyncResult = ar
        ' Fields are copied to locals because the callback may set them to Nothing on another
        ' thread; if either is already cleared, nothing is waited for.
        If Not a Is Nothing AndAlso Not d Is Nothing Then
            If Not a.IsCompleted Then
                ' EndInvoke blocks until Rafraichir has finished.
                d.EndInvoke(CType(a.AsyncState, BridgeTraderInterfaces.IBridgeTrader), a)
            End If
        End If
    End Sub

    Private Sub RafraichirCallBack(ByVal ar As IAsyncResult)
        CType(ar.AsyncState, CBridgeTrader).ElsymLog(TraduireMessage(Cst_Messages.RafraichissementRapports), LogLevel.Important, False)
        ' Clearing these lets a later wait call return at once.
        dlg = Nothing
        Me.ar = Nothing
    End Sub

    ''' <summary>
    ''' Rafraichissement des rapports à partir de la collection d'insts et CBridgeTrader
    ''' </summary>
    Private Sub Rafraichir(ByRef bt As BridgeTraderInterfaces.IBridgeTrader)
        ' A fresh collection is made before loading, so earlier reports are dropped rather than
        ' merged.
        pReportCats = New Collection

        Dim xml As String = CType(bt, CBridgeTrader).BTConnector.Reports()
        Dim xd As New XmlDocument
        Dim rc As CReportCategory = Nothing
        Try
            xd.LoadXml(xml)
            ' Only the children of the root element are read, one report per node, grouped by
            ' the group attribute.
            For Each XN As XmlNode In xd.DocumentElement.ChildNodes
                Dim f As String
                Try
                    f = GetAttributeText(XN, AttrReportGroup, "")
                    ' Any lookup error is swallowed and rc stays Nothing, so a new category is
                    ' created below.
                    If pReportCats.Contains(f) Then
                        If Not pReportCats(f) Is Nothing Then
                            rc = pReportCats(GetAttributeText(XN, AttrReportGroup, ""))
                        End If
                    End If
                Catch ex As Exception
                End Try
                ' The first node of a group creates the category and supplies its ID and display
                ' name; later nodes of that group only add reports.
                If rc Is Nothing Then
                    rc = New CReportCategory
                    pReportCats.Add(rc, GetAttributeText(XN, AttrReportGroup, ""))
                    rc.prvID = GetAttributeText(XN, AttrReportGroup, "")
                    rc.prvName = GetAttributeText(XN, AttrReportGroupName, "")
                End If
                ' Reports is typed as the interface, so it is cast back to CReportCol to reach the
                ' Friend add method.
                CType(CType(rc, IReportCategory).Reports, CReportCol).AjouterRapport(XN, bt)
                ' Reset so no category carries over to the next node.
                rc = Nothing
            Next
        Catch ex As Exception
            ' XML that fails to parse, or a repeated report ID rejected by Collection.Add, ends
            ' the pass here; categories already added stay and the error is logged.
            CType(bt, CBridgeTrader).ElsymLog(ex.ToString(), LogLevel.Important, False)
        End Try
    End Sub
    ''' <summary>
    ''' Deleguées pour l'interface IReportCategoryCollection
    ''' </summary>
    Private Function NbCategories() As Integer Implements IReportCategoryCollection.Count
        Return pReportCats.Count
    End Function
    ''' <summary>
    ''' Deleguées pour l'interface IReportCategoryCollection
    ''' </summary>
    Private ReadOnly Property GetCategory(ByVal Index As Object) As IReportCategory Implements IReportCategoryCollection.Item
        Get
            ' Index may be a 1-based position or a group ID string, since Collection.Item accepts
            ' either.
            Return pReportCats.Item(Index)
        End Get
    End Property
End Class
''' <summary>
''' Propriétés et méthodes d'une catégorie de rapport
''' </summary>
<System.Runtime.InteropServices.ProgId("BTLNET.CReportCategory")> _
Public Class CReportCategory
    Implements BridgeTraderInterfaces.IReportCategory

    Private pReports As IReportCollection = New CReportCol
    Private pId As String
    Private pName As String
    ''' <summary>
    ''' Deleguées pour l'interface IReportCategory
    ''' </summary>
    Private ReadOnly Property GetHidden() As Boolean Implements IReportCategory.Hidden
        Get
            ' True only when every report is hidden; the loop stops at the first visible one. With
            ' no reports, bOk keeps its default, so the category is not hidden.
            Dim bOk As Boolean
            Dim NbCol As Integer = pReports.Count
            For i As Integer = 1 To NbCol
                bOk = pReports(i).Hidden
                If bOk = False Then Exit For
            Next
            Return bOk
        End Get
    End Property
    ''' <summary>
    ''' Deleguées pour l'interface IReportCategory
    ''' </summary>
    Private ReadOnly Property GetID() As String Implements IReportCategory.ID
        Get
            Return pId
        End Get
    End Property
    ''' <summary>
    ''' Deleguées pour l'interface IReportCategory
    ''' </summary>
    Private ReadOnly Property GetName() As String Implements IReportCategory.Name
        Get
            Return pName
        End Get
    End Property
    ''' <summary>
    ''' Deleguées pour l'interface IReportCategory
    ''' </summary>
    Private ReadOnly Property GetReports() As BridgeTraderInterfaces.IReportCollection Implements BridgeTraderInterfaces.IReportCategory.Reports
        Get
            Return pReports
        End Get
    End Property
    ''' <summary>
    ''' Write-only setters let Rafraichir fill the ID and name, which the interface exposes
    ''' read-only.
    ''' </summary>
    Friend WriteOnly Property prvID() As String
        Set(ByVal Value As String)
            pId = Value
        End Set
    End Property
    Friend WriteOnly Property prvName() As String
        Set(ByVal Value As String)
            pName = Value
        End Set
    End Property
End Class

''' <summary>
''' Collection de rapports
''' </summary>
<System.Runtime.InteropServices.ProgId("BTLNET.CReportCol")> _
Public Class CReportCol
    Implements BridgeTraderInterfaces.IReportCollection

    Private pReports As New Collection

    ''' <summary>
    ''' Ajout d'un rapport via le xml
    ''' </summary>
    Friend Sub AjouterRapport(ByRef XN As XmlNode, ByVal bt As BridgeTraderInterfaces.IBridgeTrader)
        ' Nodes without a report ID are skipped, since the ID is the collection key.
        If Len(GetAttributeText(XN, AttrReportID, "")) > 0 Then
            Dim rep As New CReport
            ' A repeated ID makes Add throw, so Init never runs for it.
            Me.pReports.Add(rep, GetAttributeText(XN, AttrReportID, ""))
            rep.Init(XN, bt)
        End If
    End Sub

    Private Function NombreRapports() As Integer Implements IReportCollection.Count
        Return pReports.Count
    End Function
    ''' <summary>
    ''' Deleguées pour l'interface IReportCollection
    ''' </summary>
    Private ReadOnly Property GetReport(ByVal Index As Object) As IReport Implements IReportCollection.Item
        Get
            ' Index is a 1-based position or a report ID key.
            Return CType(pReports.Item(Index), IReport)
        End Get
    End Property
End Class
