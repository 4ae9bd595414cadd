Namespace Global.Models
''' <summary>
''' One entry of a list the user picks from: the value and the text shown for it. valueObject is the
''' value itself, value its text (so "10" = "10" for a lot size whose text is its number).
''' </summary>
Public Class PTListItem(Of T)

    Private mValue As T
    Private mDisplay As String
    ' System.Windows.TextAlignment kept as its number: a field of the WPF type would make the class
    ' unloadable where WPF is missing (Mono), even for lists that never align text.
    Private mTextAlignment As Integer

    Public Sub New(ByVal value As T, ByVal display As String)
        mValue = value
        mDisplay = display
    End Sub

    Public ReadOnly Property valueObject() As T
        Get
            Return mValue
        End Get
    End Property

    Public ReadOnly Property value() As String
        Get
            Return If(mValue Is Nothing, "", mValue.ToString())
        End Get
    End Property

    Public ReadOnly Property valueToInteger() As Integer
        Get
            Return CInt(CObj(mValue))
        End Get
    End Property

    Public Property display() As String
        Get
            Return mDisplay
        End Get
        Set(ByVal value As String)
            mDisplay = value
        End Set
    End Property

    Public Property WPFTextAlignment() As System.Windows.TextAlignment
        Get
            Return CType(mTextAlignment, System.Windows.TextAlignment)
        End Get
        Set(ByVal value As System.Windows.TextAlignment)
            mTextAlignment = CInt(value)
        End Set
    End Property

    ''' <summary>The text a ComboBox shows for the item.</summary>
    Public Overrides Function ToString() As String
        Return mDisplay
    End Function

    ''' <summary>
    ''' Fills the combo with the items and selects the one at selectedIndex (-1 or an index past the
    ''' end selects none).
    ''' </summary>
    Public Shared Sub SetControl(ByVal combo As ComboBox, ByVal items As IEnumerable(Of PTListItem(Of T)), ByVal selectedIndex As Integer)
        combo.BeginUpdate()
        Try
            combo.Items.Clear()
            For Each item As PTListItem(Of T) In items
                combo.Items.Add(item)
            Next
            combo.SelectedIndex = If(selectedIndex < combo.Items.Count, selectedIndex, -1)
        Finally
            combo.EndUpdate()
        End Try
    End Sub

End Class
End Namespace
