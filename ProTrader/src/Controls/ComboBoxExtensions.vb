Imports System.Runtime.CompilerServices

''' <summary>Extensions of the list controls the screens use.</summary>
Public Module ComboBoxExtensions

    ''' <summary>Empties the list and its text, leaving nothing selected.</summary>
    <Extension()>
    Public Sub ClearControl(ByVal combo As ComboBox)
        combo.Items.Clear()
        combo.SelectedIndex = -1
        combo.Text = ""
    End Sub

End Module
