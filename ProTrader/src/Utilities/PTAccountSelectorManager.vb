Imports BridgeTraderInterfaces

Namespace Utilities
''' <summary>
''' What a PTAccountSelector shows and what is chosen in it. The office list holds the offices the
''' broker link names (CustomerList("")); the person list holds the customers of the selected office,
''' or of the user's own office when the office list is hidden (the offices themselves when the
''' PersonType is Office). With no office selected the person list is empty, or, with
''' ShowAllPersonItemForUnselectedOffice, holds the customers of every office.
''' </summary>
Public Class PTAccountSelectorManager

    Private ReadOnly mSelector As Controls.PTAccountSelector
    Private mPersonType As BridgeTraderPersonTypes = BridgeTraderPersonTypes.Customer
    Private mPersonIsVisible As Boolean = True
    Private mPersonIsTextBox As Boolean

    Public ShowAllPersonItemForUnselectedOffice As Boolean

    ''' <summary>Another account was picked, or typed and left (SelectedValue changed).</summary>
    Public Event AccountPanelUpdated As EventHandler
    Private mLastAccount As String = ""

    Public Sub New(ByVal selector As Controls.PTAccountSelector)
        mSelector = selector
        AddHandler selector.cboOffice.SelectedIndexChanged, AddressOf OnAccountChanged
        AddHandler selector.cboPerson.SelectedIndexChanged, AddressOf OnAccountChanged
        AddHandler selector.cboPerson.Validated, AddressOf OnAccountChanged
        AddHandler selector.txtPerson.Validated, AddressOf OnAccountChanged
    End Sub

    Private Sub OnAccountChanged(ByVal sender As Object, ByVal e As EventArgs)
        If SelectedValue = mLastAccount Then Exit Sub
        mLastAccount = SelectedValue
        RaiseEvent AccountPanelUpdated(Me, EventArgs.Empty)
    End Sub

    ''' <summary>The kind of person the screen asks for; setting it fills the lists anew.</summary>
    Public Property PersonType() As BridgeTraderPersonTypes
        Get
            Return mPersonType
        End Get
        Set(ByVal value As BridgeTraderPersonTypes)
            mPersonType = value
            Dim office As String = SelectedOffice
            Fill(mSelector.cboOffice, List(""))
            SelectedOffice = office
            FillPersons()
        End Set
    End Property

    Public Property OfficeIsVisible() As Boolean
        Get
            Return mSelector.cboOffice.Visible
        End Get
        Set(ByVal value As Boolean)
            mSelector.cboOffice.Visible = value
            mSelector.PerformLayout()
            FillPersons()
        End Set
    End Property

    Public Property OfficeIsEnabled() As Boolean
        Get
            Return mSelector.cboOffice.Enabled
        End Get
        Set(ByVal value As Boolean)
            mSelector.cboOffice.Enabled = value
        End Set
    End Property

    Public Property PersonIsVisible() As Boolean
        Get
            Return mPersonIsVisible
        End Get
        Set(ByVal value As Boolean)
            mPersonIsVisible = value
            ShowPerson()
        End Set
    End Property

    ''' <summary>The person is typed in a box rather than picked from the list.</summary>
    Public Property PersonIsTextBox() As Boolean
        Get
            Return mPersonIsTextBox
        End Get
        Set(ByVal value As Boolean)
            mPersonIsTextBox = value
            ShowPerson()
        End Set
    End Property

    Public Property PersonIsEnabled() As Boolean
        Get
            Return mSelector.cboPerson.Enabled
        End Get
        Set(ByVal value As Boolean)
            mSelector.cboPerson.Enabled = value
            mSelector.txtPerson.Enabled = value
        End Set
    End Property

    Public Property Visible() As Boolean
        Get
            Return mSelector.Visible
        End Get
        Set(ByVal value As Boolean)
            mSelector.Visible = value
        End Set
    End Property

    ''' <summary>The selected office ("" for none); an office the list lacks selects none.</summary>
    Public Property SelectedOffice() As String
        Get
            Return If(CStr(mSelector.cboOffice.SelectedItem), "")
        End Get
        Set(ByVal value As String)
            mSelector.cboOffice.SelectedIndex = mSelector.cboOffice.Items.IndexOf(value)
        End Set
    End Property

    ''' <summary>
    ''' The person typed or picked ("" for none). Typed text that is no item of the list counts as
    ''' none when the selector ignores person text.
    ''' </summary>
    Public Property SelectedPerson() As String
        Get
            If mPersonIsTextBox Then Return mSelector.txtPerson.Text.Trim()
            If mSelector.cboPerson.SelectedIndex >= 0 Then Return CStr(mSelector.cboPerson.SelectedItem)
            If mSelector.IgnorePersonComboText Then Return ""
            Return mSelector.cboPerson.Text.Trim()
        End Get
        Set(ByVal value As String)
            mSelector.txtPerson.Text = value
            Dim i As Integer = mSelector.cboPerson.Items.IndexOf(value)
            mSelector.cboPerson.SelectedIndex = i
            If i < 0 Then mSelector.cboPerson.Text = value
        End Set
    End Property

    ''' <summary>The chosen account: the person while the person shows, else the office.</summary>
    Public Property SelectedValue() As String
        Get
            Return If(mPersonIsVisible, SelectedPerson, SelectedOffice)
        End Get
        Set(ByVal value As String)
            If mPersonIsVisible Then SelectedPerson = value Else SelectedOffice = value
        End Set
    End Property

    ''' <summary>Fills the person list for the office shown (see the class), keeping the person chosen.</summary>
    Friend Sub FillPersons()
        Dim person As String = SelectedPerson
        Dim persons As New List(Of String)
        If mPersonType = BridgeTraderPersonTypes.Office Then
            persons.AddRange(List(""))
        ElseIf Not OfficeIsVisible Then
            If Main.Main.ptApplication IsNot Nothing Then persons.AddRange(List(Main.Main.ptApplication.bridgeTrader.OfficeNumber))
        ElseIf SelectedOffice <> "" Then
            persons.AddRange(List(SelectedOffice))
        ElseIf ShowAllPersonItemForUnselectedOffice Then
            For Each office As String In mSelector.cboOffice.Items
                persons.AddRange(List(office))
            Next
        End If
        Fill(mSelector.cboPerson, persons)
        SelectedPerson = person
    End Sub

    Private Sub ShowPerson()
        mSelector.txtPerson.Visible = mPersonIsVisible AndAlso mPersonIsTextBox
        mSelector.cboPerson.Visible = mPersonIsVisible AndAlso Not mPersonIsTextBox
    End Sub

    ''' <summary>The broker link's customers of the office, or its offices for ""; none when it can't tell.</summary>
    Private Shared Function List(ByVal office As String) As String()
        If Main.Main.ptApplication Is Nothing Then Return New String() {}
        Try
            Return If(Main.Main.ptApplication.bridgeTrader.CustomerList(office), New String() {})
        Catch ex As Exception
            Models.Application.ApplicationModel.AppMsgBox.DebugMsg(ex, "CustomerList " & office)
            Return New String() {}
        End Try
    End Function

    Private Shared Sub Fill(ByVal combo As ComboBox, ByVal items As IEnumerable(Of String))
        combo.BeginUpdate()
        combo.Items.Clear()
        For Each item As String In items
            combo.Items.Add(item)
        Next
        combo.EndUpdate()
    End Sub

End Class
End Namespace
