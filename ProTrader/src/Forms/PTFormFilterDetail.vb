Namespace Forms
''' <summary>A window that asks for a person or office and shows the details found for them.</summary>
Public Class PTFormFilterDetail
    Inherits PTFormPrices

    Public Sub New(ByVal LoadedByWorkspace As Boolean, ByVal dockableWindow As Boolean)
        MyBase.New(LoadedByWorkspace, dockableWindow, False)
    End Sub

    ''' <summary>Makes the selector the window's person picker: its lists filled, its tip the window's.</summary>
    Protected Sub InitializeAccountSelector(ByVal selector As Controls.PTAccountSelector, ByVal toolTip As ToolTip)
        selector.AccountManager.PersonType = BridgeTraderInterfaces.BridgeTraderPersonTypes.Customer
        toolTip.SetToolTip(selector, mStrings.GetValue("lbl.reports.person.office"))
    End Sub

End Class
End Namespace
