' Maps .NET types to short lowercase names for Newtonsoft.Json type-name handling, and maps those
' names back to types. BindToName strips fixed fragments from the type's simple name and
' lowercases it. BindToType lowercases the incoming name, picks a prefix by matching it against
' fixed strings, and capitalises the first letter of what remains. It then resolves the result
' with Type.GetType, first wrapped in fixed qualifiers and then bare. RStrip is a shared regex
' helper that neither binding method calls.
Imports Newtonsoft.Json.Serialization
Imports System.Text.RegularExpressions

#Region "Newtonsoft converters"
Friend Class TypeNameSerializationBinder
    Implements ISerializationBinder

    Private Sub BindToName(serializedType As Type, ByRef assemblyName As String, ByRef typeName As String) Implements ISerializationBinder.BindToName
        ' Setting assemblyName to Nothing means only the short type name is written.
        assemblyName = Nothing
        typeName = serializedType.Name
        If Not typeName.StartsWith(u(Of String)(4122496557UI)) Then
            ' The leading character is dropped only for names lacking the fixed prefix checked
            ' above.
            typeName = typeName.Substring(1)
            typeName = typeName.Replace(u(Of String)(2850844904UI), "")
            ' The fragment is removed only when it isn't the whole name, so such a name is never
            ' emptied.
            If typeName <> t(Of String)(1150701895UI) Then
                typeName = typeName.Replace(t(Of String)(1150701895UI), "")
            End If
            typeName = typeName.Replace(x(Of String)(2538958261UI), "")
        End If
        typeName = typeName.ToLower()
    End Sub

    Private Function BindToType(assemblyName As String, typeName As String) As Type Implements ISerializationBinder.BindToType
        Dim result As Type
        Dim prefix As String = ""
        typeName = typeName.ToLower()
        If typeName.StartsWith(v(Of String)(180092822UI)) Then
            prefix = v(Of String)(2049955773UI)
            typeName = typeName.Replace(v(Of String)(180092822UI), "")
            If typeName.StartsWith(w(Of String)(3292725692UI)) Then
                ' Substring(5, 1) needs at least six characters here, or it throws
                ' ArgumentOutOfRangeException.
                typeName = v(Of String)(730251823UI) & typeName.Substring(5, 1).ToUpper() & typeName.Substring(6).ToLower()
            ElseIf typeName.Equals(x(Of String)(1148231734UI)) Then
                typeName = ""
            End If
        ElseIf typeName.Equals(t(Of String)(1087207689UI)) Then
            prefix = w(Of String)(2761054683UI)
            typeName = ""
        ElseIf Not typeName.StartsWith(w(Of String)(4025782078UI)) Then
            Select Case typeName
                Case u(Of String)(282397861UI), x(Of String)(2201611989UI), t(Of String)(875412938UI)
                    prefix = t(Of String)(1862756659UI)
                Case Else
                    prefix = v(Of String)(1155470671UI)
            End Select
            If typeName = v(Of String)(605311670UI) Then
                typeName = x(Of String)(810885462UI)
            End If
        End If
        ' An empty name resolves to the prefix alone.
        If typeName.Length <= 0 Then
            typeName = prefix
        Else
            ' For example, a name "item" becomes the prefix followed by "Item".
            typeName = prefix & typeName.ToUpper().Substring(0, 1) & typeName.Substring(1)
        End If
        result = Nothing
        If typeName.Equals(w(Of String)(2761054683UI)) Then
            result = Type.GetType(v(Of String)(384231591UI) & typeName & t(Of String)(3900938307UI), False)
        Else
            result = Type.GetType(v(Of String)(53458538UI) & typeName & x(Of String)(332661897UI), False)
        End If
        ' This falls back to the bare name when the qualified lookup returned Nothing.
        If result Is Nothing Then
            result = Type.GetType(typeName)
        End If
        Return result
    End Function

    ''' <summary>
    ''' The removeEndChar flag chooses which pair of regex replacements runs, and text that matches
    ''' neither pattern is returned unchanged.
    ''' </summary>
    Friend Shared Function RStrip(s As String, removeEndChar As Boolean) As String
        Dim a = s
        If removeEndChar Then
            a = Regex.Replace(a, v("Җڂڮڢۋۭஷ఻ൾຸ༳࿨ါ჌ᄢረይⅳ℀⍄▬⨝ⰵࢵⶍⷐぎアⱮ嶏꙲ᚰꚨꞚꢜবǂ爟"), w("矤篤絨"))
            a = Regex.Replace(a, t("쐬朐曔片Ꚍἓ⚧┬⎄┠ⱻ⩼⥛⣘ⓢⶒ⌒⹫⡴Ⅴ∌▮❜㟰椨エ"), v("ࣶ࣪刉匧"))
        Else
            a = Regex.Replace(a, x("⇸⏣┑㨟㼵䑳㳭⚥㕁㯊埌忖炻贂䲌䪵㬩㖵"), w("ࣚ"))
            a = Regex.Replace(a, w("一䶹䰲秦侊徤亞椧遲⪵▥⊥⎹䗮ၺ༅ک઀ࡓࣿஏૉ࢑࣊ࠔࡋࠄक़ब̥ˍ"), x("᜾ᝠ靚乓⩽▙⏵㉳"))
        End If
        Return a
    End Function
End Class
#End Region
