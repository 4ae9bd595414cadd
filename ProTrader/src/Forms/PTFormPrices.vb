Imports IxroLor

Namespace Forms
''' <summary>
''' A window that shows prices. While it is open, PTApplication hands it each symbol's prices
''' (OnFormUpdatePrice, from any thread); on the window's thread the prices of a symbol the window
''' has (HasSymbolForUpdate) go to OnFormUpdatePriceCore. Nothing means "refresh everything".
''' AlertException and ResetForm bring a background job's end to the window's thread.
''' </summary>
Public Class PTFormPrices
    Inherits PTForm

    Protected mApplication As Base.PTApplication
    ''' <summary>Set once the window is closing; prices are no longer shown then.</summary>
    Protected mClosing As Boolean

    ''' <summary>
    ''' handleConfigurationEvents: the window would follow the server's configuration pushes; none
    ''' arrive (see the README's hidden strings) and no window asks for them.
    ''' </summary>
    Public Sub New(ByVal LoadedByWorkspace As Boolean, ByVal dockableWindow As Boolean, ByVal handleConfigurationEvents As Boolean)
        MyBase.New(LoadedByWorkspace, dockableWindow)
        mApplication = Main.Main.ptApplication
        If mApplication IsNot Nothing Then mApplication.AddPriceForm(Me)
    End Sub

    ''' <summary>True when the window shows the symbol, so its prices are wanted.</summary>
    Protected Overridable Function HasSymbolForUpdate(ByVal Symbol As ISymbol) As Boolean
        Return True
    End Function

    ''' <summary>Shows the symbol's new prices (or, for Nothing, brings everything up to date).</summary>
    Protected Overridable Sub OnFormUpdatePriceCore(ByVal companyPrice As ICompanyPrices)
    End Sub

    ''' <summary>From another thread the call is posted to the window's thread, and the posted call returned.</summary>
    Public Function OnFormUpdatePrice(ByVal companyPrice As ICompanyPrices) As IAsyncResult
        If mClosing OrElse IsDisposed Then Return Nothing
        If InvokeRequired Then
            If IsHandleCreated Then Return BeginInvoke(New Func(Of ICompanyPrices, IAsyncResult)(AddressOf OnFormUpdatePrice), companyPrice)
            Return Nothing
        End If
        If companyPrice Is Nothing OrElse HasSymbolForUpdate(companyPrice.Symbol) Then OnFormUpdatePriceCore(companyPrice)
        Return Nothing
    End Function

    Public Sub AlertException(ByVal ex As Exception)
        If InvokeRequired Then
            Invoke(New Action(Of Exception)(AddressOf AlertException), ex)
            Exit Sub
        End If
        AlertExceptionUI("error.technical.difficulties", ex)
    End Sub

    ''' <summary>Tells the user of the error: statusToken is the message key.</summary>
    Protected Overridable Sub AlertExceptionUI(ByVal statusToken As String, ByVal exCaught As Exception)
        mMsgBox.ErrorMsg(statusToken, exCaught)
    End Sub

    Public Sub ResetForm()
        If InvokeRequired Then
            Invoke(New Action(AddressOf ResetForm))
            Exit Sub
        End If
        ResetFormUI()
    End Sub

    ''' <summary>Makes the window ready for the next request.</summary>
    Protected Overridable Sub ResetFormUI()
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>Gives up the request in progress.</summary>
    Protected Overridable Sub CancelOperationUI()
        Me.Cursor = Cursors.Default
    End Sub

    Protected Overrides Sub OnFormClosed(ByVal e As FormClosedEventArgs)
        mClosing = True
        If mApplication IsNot Nothing Then mApplication.RemovePriceForm(Me)
        MyBase.OnFormClosed(e)
    End Sub

End Class
End Namespace
