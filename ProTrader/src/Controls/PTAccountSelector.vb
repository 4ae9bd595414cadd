Namespace Controls
''' <summary>
''' Picks the person or office a screen works for: an office list and, beside it, the person as a
''' list or as a number box. What shows is set through AccountManager (PTAccountSelectorManager),
''' which fills the lists from the broker link.
''' </summary>
Public Class PTAccountSelector
    Inherits UserControl

    Friend ReadOnly cboOffice As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList}
    Friend ReadOnly cboPerson As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDown}
    Friend ReadOnly txtPerson As New TextBox With {.Visible = False}
    Private ReadOnly mManager As Utilities.PTAccountSelectorManager
    Private mPersonWidthPercent As Short = 50

    ''' <summary>Typed person text that is no item of the list counts as no person.</summary>
    Public IgnorePersonComboText As Boolean

    Public Sub New()
        Controls.AddRange(New Control() {cboOffice, cboPerson, txtPerson})
        mManager = New Utilities.PTAccountSelectorManager(Me)
        AddHandler cboOffice.SelectedIndexChanged, Sub() mManager.FillPersons()
    End Sub

    Public ReadOnly Property AccountManager() As Utilities.PTAccountSelectorManager
        Get
            Return mManager
        End Get
    End Property

    ''' <summary>The person's share of the width, in percent, when the office shows too.</summary>
    Public Property PersonWidthPercent() As Short
        Get
            Return mPersonWidthPercent
        End Get
        Set(ByVal value As Short)
            mPersonWidthPercent = value
            PerformLayout()
        End Set
    End Property

    ''' <summary>
    ''' True when the person entered can be used: none is needed unless required; else the user is
    ''' told a value is required. (Whether the session may see the person is the server's to say.)
    ''' </summary>
    Public Function Validateperson(ByVal required As Boolean) As Boolean
        If Not required OrElse mManager.SelectedPerson <> "" Then Return True
        Call New Utilities.PTMsgBox(FindForm()).ErrorMsg("error.value.is.required")
        Return False
    End Function

    Protected Overrides Sub OnLayout(ByVal e As LayoutEventArgs)
        MyBase.OnLayout(e)
        Dim personLeft As Integer = 0
        If cboOffice.Visible Then
            personLeft = Width * (100 - mPersonWidthPercent) \ 100
            cboOffice.SetBounds(0, 0, personLeft - 2, Height)
        End If
        cboPerson.SetBounds(personLeft, 0, Width - personLeft, Height)
        txtPerson.SetBounds(personLeft, 0, Width - personLeft, Height)
    End Sub

End Class
End Namespace
