Imports System.IO

Namespace Strings
''' <summary>
''' The program's string table for one language: the file Strings\{language}.txt beside the program,
''' one "key=value" line per string ("#" starts a comment line). Values may hold {0}-style
''' placeholders for GetValueWithParms. A key the file lacks comes back as
''' the key itself, so a missing string shows where it is used.
''' </summary>
Public Class PTStrings

    Private ReadOnly mValues As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Public Sub New(ByVal language As String)
        Dim file As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Strings", language & ".txt")
        For Each line As String In IO.File.ReadAllLines(file, Text.Encoding.UTF8)
            Dim i As Integer = line.IndexOf("="c)
            If i <= 0 OrElse line.StartsWith("#") Then Continue For
            mValues(line.Substring(0, i).Trim()) = line.Substring(i + 1).Trim()
        Next
    End Sub

    Public Function GetValue(ByVal key As String) As String
        Dim value As String = Nothing
        If key IsNot Nothing AndAlso mValues.TryGetValue(key, value) Then Return value
        Return key
    End Function

    Public Function GetValueWithParms(ByVal key As String, ByVal parms() As Object) As String
        Return String.Format(GetValue(key), parms)
    End Function

End Class
End Namespace
