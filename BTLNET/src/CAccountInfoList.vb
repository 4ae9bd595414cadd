' Loads account records from an XML reader into a table keyed by person number, and hands that
' table out to callers. ReadAccounts turns each record's named values into a dictionary, and
' ParseAccountInfo turns that dictionary into an accountInfoStruct. The new set replaces the old
' contents of FAccounts only after every record has been read. GetAccounts returns the shared
' table itself, so a later ReadAccounts call clears and refills what callers already hold.
Imports BridgeTraderInterfaces

Public Class CAccountInfoList
    Private FAccounts As New Hashtable()

    ''' <summary>
    ''' Returns False only when the reader is Nothing; otherwise it returns True, or it throws an
    ''' exception that wraps the first error from reading or parsing.
    ''' </summary>
    Friend Function ReadAccounts(ByRef srcStream As System.Xml.XmlReader) As Boolean
        Dim Result As Boolean = True
        Dim doc As New Xml.XmlDocument

        If srcStream Is Nothing Then
            Result = False
        Else
            srcStream.MoveToContent()
            SyncLock FAccounts.SyncRoot
                ' Replaced inside the lock, so readers never see a half-old table; a failing record
                ' leaves the current table as it was.
                Dim loaded As New Hashtable()

                While srcStream.Read
                    Try
                        If srcStream.IsStartElement Then
                            ' Both record forms are accepted: SimpleXml_AccountInfo carries its
                            ' fields as attributes, and AccountInfo carries them as child
                            ' elements.
                            If srcStream.Name = "SimpleXml_AccountInfo" OrElse srcStream.Name = "AccountInfo" Then
                                Dim values As New Dictionary(Of String, String)

                                If srcStream.Name = "SimpleXml_AccountInfo" Then
                                    While srcStream.MoveToNextAttribute
                                        values.Add(srcStream.Name, srcStream.Value)
                                    End While
                                Else
                                    ' Reads the child elements up to this record's end tag; a
                                    ' repeated element name makes Add throw.
                                    Dim recordDepth As Integer = srcStream.Depth
                                    Dim isEmptyRecord As Boolean = srcStream.IsEmptyElement
                                    ' MoveToContent skips whitespace and comments, so the loop
                                    ' stops at this record's own end tag and not at a nested one.
                                    ' A self-closing record has no end tag, so the loop is skipped
                                    ' and all fields keep their defaults.
                                    While Not isEmptyRecord AndAlso srcStream.Read() AndAlso Not (srcStream.MoveToContent() = System.Xml.XmlNodeType.EndElement AndAlso srcStream.Depth = recordDepth)
                                        If (srcStream.IsStartElement) Then
                                            values.Add(srcStream.Name, srcStream.ReadString())
                                        End If
                                    End While
                                End If

                                Dim info As accountInfoStruct = ParseAccountInfo(values)
                                ' Later records overwrite earlier ones with the same PersonNumber.
                                ' A record without a PersonNumber is stored under 0.
                                loaded(info.PersonNumber) = info
                            End If
                        End If
                    Catch ex As Exception
                        Throw New Exception("Error in reading customers", ex)
                    End Try
                End While

                FAccounts.Clear()
                For Each entry As DictionaryEntry In loaded
                    FAccounts(entry.Key) = entry.Value
                Next
            End SyncLock
        End If

        Return Result
    End Function


    ''' <summary>
    ''' Unknown field names are ignored, and fields that are absent keep the defaults set below,
    ''' such as Multiplier 1. A value that cannot be converted, for example PersonNumber "abc",
    ''' throws, and ReadAccounts wraps that error.
    ''' </summary>
    Private Shared Function ParseAccountInfo(ByVal fields As System.Collections.Generic.Dictionary(Of String, String)) As BridgeTraderInterfaces.accountInfoStruct
        Dim info As New BridgeTraderInterfaces.accountInfoStruct()
        info.PersonType = 0
        info.PersonNumber = 0
        info.OfficeNumber = 0
        info.IsDemoAccount = False
        info.GroupNumber = 0
        info.Multiplier = 1
        info.PersonLevel = 0
        info.IsErrorAccount = False
        ' The default is a list holding one empty string, not an empty list.
        info.RestrictedAccess = (New String() {String.Empty}).ToList

        For Each pair As KeyValuePair(Of String, String) In fields
            Dim fieldName As String = pair.Key
            Dim fieldvalue As String = pair.Value
            Select Case fieldName
                Case "PersonType"
                    info.PersonType = CType(fieldvalue, Integer)
                Case "PersonNumber"
                    info.PersonNumber = CType(fieldvalue, Integer)
                Case "OfficeNumber"
                    info.OfficeNumber = CType(fieldvalue, Integer)
                Case "IsDemoAccount"
                    info.IsDemoAccount = CType(fieldvalue, Boolean)
                Case "GroupNumber"
                    info.GroupNumber = CType(fieldvalue, Integer)
                Case "Multiplier"
                    info.Multiplier = CType(fieldvalue, Integer)
                Case "PersonLevel"
                    info.PersonLevel = CType(fieldvalue, Integer)
                Case "IsErrorAccount"
                    info.IsErrorAccount = CType(fieldvalue, Boolean)
                Case "RestrictedAccess"
                    info.RestrictedAccess = New List(Of String)
                    Try
                        ' Split keeps empty entries: "A,,B" gives "A", "", "B", and "" gives a
                        ' single empty string.
                        info.RestrictedAccess.AddRange(fieldvalue.Split(","c))
                    Catch
                        'do nothing, because RestrictedAccess content may be wrong
                    End Try
            End Select
        Next

        Return info

    End Function
    Public Function GetAccounts() As Hashtable
        SyncLock FAccounts.SyncRoot
            Return FAccounts
        End SyncLock
    End Function
End Class
