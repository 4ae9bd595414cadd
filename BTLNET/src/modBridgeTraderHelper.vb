' Gathers the library's shared helpers: reading and building XML, XML and JSON serialization,
' tolerant number and date parsing, mapping between position types and order type plus time in
' force, counted and grouped dictionaries, delegate dispatch, and the names shared with the
' server. The XML readers take a start node and an XPath, and fall back to a caller-given default
' when the node is absent or its text does not parse. Each XmlDocument overload starts its lookup
' at the document's first child and then delegates to the XmlNode overload. Every serializer
' writes into a MemoryStream and turns the stream's raw buffer into text through GetXmlFromBuffer.
' DeserializeDataContract tells JSON from XML by the first non-blank character, which pairs it
' with SerializeWithKnownTypes. ToPositionType and the two PositionTypeTo functions are inverse
' tables over position values 1 to 12.
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Runtime.Serialization
Imports System.Text
Imports BridgeTraderInterfaces
Imports ElsymLogger
Imports MelneVio
Imports IxroLor
Imports Newtonsoft.Json

Public Module modBridgeTraderHelper

    Friend ReadOnly Text01 As String = ""
    ''' <summary>
    ''' Passed as the source argument of every Err.Raise in ToPositionType.
    ''' </summary>
    Friend ReadOnly ErrorSource As String = ""
    Friend ReadOnly Text03 As String = ""
    Friend ReadOnly Text04 As String = ""
    Friend ReadOnly Text05 As String = ""
    Friend ReadOnly Text06 As String = ""
    Friend ReadOnly Text07 As String = ""
    Friend ReadOnly Text08 As String = ""
    Friend ReadOnly Text09 As String = ""
    Friend ReadOnly Text10 As String = ""
    Friend ReadOnly Text11 As String = ""
    ''' <summary>
    ''' Description raised with code vbObjectError + 10010 when ToPositionType gets an order type
    ''' other than 1, 2, 4 or 9.
    ''' </summary>
    Friend ReadOnly UnsupportedOrderTypeMessage As String = ""
    ''' <summary>
    ''' Description raised with code vbObjectError + 10009 when ToPositionType gets a time in force
    ''' that the given order type does not allow.
    ''' </summary>
    Friend ReadOnly InvalidTimeInForceMessage As String = ""
    Friend ReadOnly Text14 As String = ""
    ''' <summary>
    ''' Must stay above every field that concatenates it. Module fields initialize from top to
    ''' bottom, so a field placed above this one would read KeyPrefix before it is assigned.
    ''' </summary>
    Friend ReadOnly KeyPrefix As String = ""
    Friend ReadOnly Text16 As String = KeyPrefix & ""
    Friend ReadOnly Text17 As String = KeyPrefix & ""
    Friend ReadOnly Text18 As String = KeyPrefix & ""
    Friend ReadOnly Text19 As String = KeyPrefix & ""
    Friend ReadOnly Text20 As String = KeyPrefix & ""
    Friend ReadOnly Text21 As String = KeyPrefix & ""
    Friend ReadOnly Text22 As String = KeyPrefix & ""
    Friend ReadOnly Text23 As String = KeyPrefix & ""
    Friend ReadOnly Text24 As String = KeyPrefix & ""
    Friend ReadOnly Text25 As String = KeyPrefix & ""
    Friend ReadOnly Text26 As String = KeyPrefix & ""
    Friend ReadOnly Text27 As String = KeyPrefix & ""
    Friend ReadOnly Text28 As String = KeyPrefix & ""
    Friend ReadOnly Text29 As String = KeyPrefix & ""
    Friend ReadOnly Text30 As String = KeyPrefix & ""
    Friend ReadOnly Text31 As String = KeyPrefix & ""
    Friend ReadOnly Text32 As String = KeyPrefix & ""
    Friend ReadOnly Text33 As String = KeyPrefix & ""
    Friend ReadOnly Text34 As String = KeyPrefix & ""
    Friend ReadOnly Text35 As String = KeyPrefix & ""
    Friend ReadOnly Text36 As String = KeyPrefix & ""
    Friend ReadOnly Text37 As String = KeyPrefix & ""
    Friend ReadOnly Text38 As String = KeyPrefix & ""
    Friend ReadOnly Text39 As String = KeyPrefix & ""
    Friend ReadOnly Text40 As String = KeyPrefix & ""
    Friend ReadOnly Text41 As String = KeyPrefix & ""
    Friend ReadOnly Text42 As String = KeyPrefix & ""
    Friend ReadOnly Text43 As String = KeyPrefix & ""
    Friend ReadOnly Text44 As String = KeyPrefix & ""
    Friend ReadOnly Text45 As String = KeyPrefix & ""
    Friend ReadOnly Text46 As String = KeyPrefix & ""
    Friend ReadOnly Text47 As String = KeyPrefix & ""
    Friend ReadOnly Text48 As String = KeyPrefix & ""
    Friend ReadOnly Text49 As String = KeyPrefix & ""
    Friend ReadOnly Text50 As String = KeyPrefix & ""
    Friend ReadOnly Text51 As String = KeyPrefix & ""
    Friend ReadOnly Text52 As String = KeyPrefix & ""
    Friend ReadOnly Text53 As String = KeyPrefix & ""
    Friend ReadOnly Text54 As String = KeyPrefix & ""
    Friend ReadOnly Text55 As String = KeyPrefix & ""
    Friend ReadOnly Text56 As String = KeyPrefix & ""
    Friend ReadOnly Text57 As String = KeyPrefix & ""
    Friend ReadOnly Text58 As String = KeyPrefix & ""
    Friend ReadOnly Text59 As String = KeyPrefix & ""
    Friend ReadOnly Text60 As String = KeyPrefix & ""
    Friend ReadOnly Text61 As String = KeyPrefix & ""
    Friend ReadOnly Text62 As String = KeyPrefix & ""
    Friend ReadOnly Text63 As String = KeyPrefix & ""
    Friend ReadOnly Text64 As String = KeyPrefix & ""
    Friend ReadOnly Text65 As String = KeyPrefix & ""
    Friend ReadOnly Text66 As String = KeyPrefix & ""
    Friend ReadOnly Text67 As String = KeyPrefix & ""
    Friend ReadOnly Text68 As String = KeyPrefix & ""
    Friend ReadOnly Text69 As String = ""
    Friend ReadOnly Text70 As String = ""
    Friend ReadOnly Text71 As String = ""
    Friend ReadOnly Text72 As String = ""
    Friend ReadOnly Text73 As String = ""
    Friend ReadOnly Text74 As String = ""
    Friend ReadOnly Text75 As String = ""
    Friend ReadOnly Text76 As String = ""
    Friend ReadOnly Text77 As String = ""
    Friend ReadOnly Text78 As String = ""
    Friend ReadOnly Text79 As String = ""
    Friend ReadOnly Text80 As String = ""
    Friend ReadOnly Text81 As String = ""
    Friend ReadOnly Text82 As String = KeyPrefix & ""
    Friend ReadOnly Text83 As String = ""
    Friend ReadOnly Text84 As String = ""
    Friend ReadOnly Text85 As String = ""
    Friend ReadOnly Text86 As String = ""
    Friend ReadOnly Text87 As String = ""
    Friend ReadOnly Text88 As String = ""
    Friend ReadOnly Text89 As String = ""
    Friend ReadOnly Text90 As String = ""
    Friend ReadOnly Text91 As String = ""
    Friend ReadOnly Text92 As String = ""
    Friend ReadOnly Text93 As String = ""
    Friend ReadOnly Text94 As String = ""
    Friend ReadOnly Text95 As String = ""
    Friend ReadOnly Text96 As String = ""
    Friend ReadOnly Text97 As String = ""
    Friend ReadOnly Text98 As String = ""

    ''' <summary>
    ''' Millisecond count from the Windows multimedia timer since system start. The native result is
    ''' an unsigned 32-bit value, so past Int32.MaxValue it reads as negative in this Integer
    ''' declaration, and it wraps to zero after about 49.7 days.
    ''' </summary>
    Friend Declare Function TimeGetTime Lib "winmm.dll" Alias "timeGetTime" () As Integer

#Region "MelneVio apis"
    ''' <summary>
    ''' Holds only two distinct values, because the aliases reuse them: btGET and btlGetForScript
    ''' equal btlGET (0), and POST and btlPostForScript equal btlPOST (1). A comparison cannot tell
    ''' an alias from its base name, and ToString on such a value may give any of the names that
    ''' share it.
    ''' </summary>
    Public Enum btlGetPost
        btlGET
        btlPOST
        btGET = btlGET
        POST = btlPOST
        btlGetForScript = btlGET
        btlPostForScript = btlPOST
    End Enum
#End Region

#Region "Helpers"
    ''' <summary>
    ''' Shared read-only texts kept in a nested class. Only Entry01 carries the module's KeyPrefix
    ''' in front.
    ''' </summary>
    Friend Class TextTable
        Friend Shared ReadOnly Entry01 As String = KeyPrefix & ""
        Friend Shared ReadOnly Entry02 As String = ""
        Friend Shared ReadOnly Entry03 As String = ""
        Friend Shared ReadOnly Entry04 As String = ""
        Friend Shared ReadOnly Entry05 As String = ""
        Friend Shared ReadOnly Entry06 As String = ""
        Friend Shared ReadOnly Entry07 As String = ""
        Friend Shared ReadOnly Entry08 As String = ""
        Friend Shared ReadOnly Entry09 As String = ""
        Friend Shared ReadOnly Entry10 As String = ""
        Friend Shared ReadOnly Entry11 As String = ""
        Friend Shared ReadOnly Entry12 As String = ""
        Friend Shared ReadOnly Entry13 As String = ""
        Friend Shared ReadOnly Entry14 As String = ""
        Friend Shared ReadOnly Entry15 As String = ""
        Friend Shared ReadOnly Entry16 As String = ""
        Friend Shared ReadOnly Entry17 As String = ""
        Friend Shared ReadOnly Entry18 As String = ""
        Friend Shared ReadOnly Entry19 As String = ""
        Friend Shared ReadOnly Entry20 As String = ""
        Friend Shared ReadOnly Entry21 As String = ""
        Friend Shared ReadOnly Entry22 As String = ""
        Friend Shared ReadOnly Entry23 As String = ""
        Friend Shared ReadOnly Entry24 As String = ""
        Friend Shared ReadOnly Entry25 As String = ""
        Friend Shared ReadOnly Entry26 As String = ""
        Friend Shared ReadOnly Entry27 As String = ""
        Friend Shared ReadOnly Entry28 As String = ""
        Friend Shared ReadOnly Entry29 As String = ""
        Friend Shared ReadOnly Entry30 As String = ""
        Friend Shared ReadOnly Entry31 As String = ""
        Friend Shared ReadOnly Entry32 As String = ""
        Friend Shared ReadOnly Entry33 As String = ""
        Friend Shared ReadOnly Entry34 As String = ""
        Friend Shared ReadOnly Entry35 As String = ""
        Friend Shared ReadOnly Entry36 As String = ""
        Friend Shared ReadOnly Entry37 As String = ""
        Friend Shared ReadOnly Entry38 As String = ""
        Friend Shared ReadOnly Entry39 As String = ""
        Friend Shared ReadOnly Entry40 As String = ""
        Friend Shared ReadOnly Entry41 As String = ""
        Friend Shared ReadOnly Entry42 As String = ""
        Friend Shared ReadOnly Entry43 As String = ""
        Friend Shared ReadOnly Entry44 As String = ""
        Friend Shared ReadOnly Entry45 As String = ""
    End Class
#End Region

#Region "XML-Manipulation Functions"


    'viene passato un path
    'tipo: "//DomainServer/usrs/user[@id='1']/downloadFolder"
    'e torna il danodo
    Friend Function FindParentNodeByText(ByRef xmldoc As XmlDocument, strPath As String, strNodeText As String) As XmlNode
        ' Scans every node the XPath selects and keeps the parent of the last node whose InnerText
        ' equals strNodeText exactly, case-sensitive and untrimmed. With no match the result is
        ' Nothing. Example: for three selected nodes with texts A, B, B, the parent of the third
        ' node is returned.
        Dim selectedNode As XmlNode = Nothing
        Dim x As Integer
        Dim oNodes As XmlNodeList
        oNodes = xmldoc.SelectNodes(strPath)

        For x = 0 To oNodes.Count - 1
            If oNodes.Item(x).InnerText = strNodeText Then
                selectedNode = oNodes.Item(x).ParentNode()
            End If
        Next x

        FindParentNodeByText = selectedNode
    End Function

    'da informazioni
    Friend Sub SetNodeText(ByRef xmlNode As XmlNode, strPath As String, varValue As Object)
        ' Does nothing when either the start node or the XPath target is absent, so a misspelled
        ' path writes nothing and raises nothing. Setting InnerText replaces all children of the
        ' target with one text node.
        If Not xmlNode Is Nothing Then
            Dim x As XmlNode
            x = xmlNode.SelectSingleNode(strPath)
            If Not x Is Nothing Then
                x.InnerText = varValue
            End If
        End If
    End Sub

    'legge una informazione
    Friend Function GetAttributeText(ByRef xmlNode As XmlNode, ByVal attributeName As String, ByVal defaultValue As String) As String
        ' The default comes back untrimmed, while the text of a found attribute is trimmed, so ' 5
        ' ' returns '5'. xmlNode must be an element that is not Nothing, because its Attributes
        ' collection is read without a check.
        GetAttributeText = defaultValue
        If Not xmlNode.Attributes(attributeName) Is Nothing Then
            GetAttributeText = xmlNode.Attributes(attributeName).InnerText.Trim()
        End If
    End Function

    'overload
    Friend Function GetNodeText(ByRef xmlDoc As XmlDocument, strPath As String) As String
        ' Starts the lookup at the document's first child, which is the XML declaration when the
        ' document has one. Paths beginning with // still search the whole document from any node,
        ' but a relative path only resolves when the root element comes first. A Nothing document,
        ' or any exception such as an invalid XPath, gives the empty result.
        Try
            If xmlDoc IsNot Nothing Then
                GetNodeText = GetNodeText(xmlDoc.FirstChild, strPath)
            Else : GetNodeText = ""
            End If
        Catch ex As Exception
            GetNodeText = ""
        End Try

    End Function

    'legge una informazione
    Friend Function GetNodeInnerXml(ByRef xmlNode As XmlNode, strPath As String, Optional strDefaultValue As String = "") As String
        ' Unlike GetNodeText, this returns the target's markup, so child elements come back as
        ' tags and text keeps its entity escapes. For example, selecting a in <a><b>x</b></a>
        ' gives '<b>x</b>'.
        Dim x As XmlNode
        GetNodeInnerXml = strDefaultValue
        If Not xmlNode Is Nothing Then
            x = xmlNode.SelectSingleNode(strPath)
            If Not x Is Nothing Then
                GetNodeInnerXml = x.InnerXml
            End If
        End If
    End Function

    'legge una informazione
    Friend Function GetNodeText(ByRef xmlNode As XmlNode, strPath As String, Optional strDefaultValue As String = "") As String
        ' Most helpers below read through this one. The default comes back both when the start
        ' node is Nothing and when the XPath matches nothing, so a caller cannot tell those cases
        ' apart. A matched node with no text gives an empty string rather than the default.
        Dim x As XmlNode
        GetNodeText = strDefaultValue
        If Not xmlNode Is Nothing Then
            x = xmlNode.SelectSingleNode(strPath)
            If Not x Is Nothing Then
                GetNodeText = x.InnerText
            End If
        End If
    End Function

    'legge una informazione
    Friend Function GetNodeInteger(ByRef xmlDoc As XmlDocument, strPath As String, Optional notused As Integer = Nothing) As Integer
        ' Parses with NumberStyles.Any under the invariant culture, so '1,234' gives 1234, '(5)'
        ' gives -5 and '12.0' gives 12, while '12.5' fails. A failed parse or an absent node
        ' returns notused, which is 0 when omitted. No exception escapes here, because the
        ' document overload of GetNodeText already catches.
        Dim i As Integer
        If Int32.TryParse(GetNodeText(xmlDoc, strPath), NumberStyles.Any, CultureInfo.InvariantCulture, i) Then
            GetNodeInteger = i
        Else
            GetNodeInteger = notused
        End If
    End Function

    Friend Function GetNodeBoolean(ByRef xmlDoc As XmlDocument, strPath As String, Optional notused As Boolean = Nothing) As Boolean
        ' This Try also absorbs what the node overload lets through: a Nothing document and text
        ' that CBool cannot convert both end in notused.
        Try
            Return GetNodeBoolean(xmlDoc.FirstChild, strPath, notused)
        Catch ex As Exception
            Return notused
        End Try
    End Function

    ''' <summary>
    ''' Converts with CBool, which accepts True or False in any letter case and also numeric text,
    ''' so '0' gives False and '2' gives True. Any other non-empty text throws InvalidCastException
    ''' to the caller, since this overload has no Try. Empty or absent text returns notused, which
    ''' is False when omitted.
    ''' </summary>
    Friend Function GetNodeBoolean(ByRef xmlNode As XmlNode, strPath As String, Optional notused As Boolean = Nothing) As Boolean
        Dim dummy As String
        GetNodeBoolean = notused
        dummy = GetNodeText(xmlNode, strPath, "")
        If Len(dummy) > 0 Then
            GetNodeBoolean = CBool(dummy)
        Else
            GetNodeBoolean = notused
        End If
    End Function

    'legge una informazione
    Friend Function GetNodeDouble(ByRef xmlDoc As XmlDocument, strPath As String, Optional notused As Double = Nothing) As Double
        ' Only a Nothing document can throw here, through xmlDoc.FirstChild. Unparsable text is
        ' already turned into notused by the node overload.
        Try
            Return GetNodeDouble(xmlDoc.FirstChild, strPath, notused)
        Catch ex As Exception
            Return notused
        End Try
    End Function

    ''' <summary>
    ''' NumberStyles.Any under the invariant culture accepts grouping commas, exponents and
    ''' parentheses: '1,234.5' gives 1234.5, '1e3' gives 1000 and '(2)' gives -2. A comma used as a
    ''' decimal separator is read as grouping, so '1,5' gives 15.
    ''' </summary>
    Friend Function GetNodeDouble(ByRef xmlNode As XmlNode, strPath As String, Optional notused As Double = Nothing) As Double
        Dim i As Double
        If Double.TryParse(GetNodeText(xmlNode, strPath, ""), NumberStyles.Any, CultureInfo.InvariantCulture, i) Then
            GetNodeDouble = i
        Else
            GetNodeDouble = notused
        End If
    End Function

    ''' <summary>
    ''' Builds a new XmlSerializer on each call and writes value into a MemoryStream through
    ''' SerializeToStream. GetXmlFromBuffer then turns the stream's whole buffer into text. The
    ''' stream can still be read afterwards because disposing the XmlWriter leaves its output stream
    ''' open. When bm is given, it is marked after writing and, through Finally, even when
    ''' extraction throws.
    ''' </summary>
    Public Function SerializeXmlSerializer(value As Object, type As Type, Optional ByRef bm As Benchmarker = Nothing) As String
        Dim s As New XmlSerializer(type)
        Using stream As New IO.MemoryStream()
            SerializeToStream(s, value, stream, bm)
            If bm IsNot Nothing Then bm.Mark("bin write")
            Try
                Return GetXmlFromBuffer(stream.GetBuffer)
            Finally
                If bm IsNot Nothing Then bm.Mark("bin string")
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Writes the whole document as UTF-8 into memory, without an XML declaration. The text is cut
    ''' from the first '&lt;' to the last '&gt;', which drops any byte-order mark and the buffer's
    ''' spare capacity.
    ''' </summary>
    Public Function XmlDocToString(ByRef xmldoc As XmlDocument) As String
        Dim xmlWriterSettings As Xml.XmlWriterSettings = New Xml.XmlWriterSettings() With {.OmitXmlDeclaration = True, .Encoding = Encoding.UTF8}
        Using ms = New MemoryStream()
            Using xmlWriter As XmlWriter = XmlWriter.Create(ms, xmlWriterSettings)
                xmldoc.WriteTo(xmlWriter)
                ' The writer holds output until it is flushed, so reading the buffer before this
                ' call could return incomplete text.
                xmlWriter.Flush()
                Return GetXmlFromBuffer(ms.GetBuffer)
            End Using
        End Using

    End Function

    Public Sub SerializeToStream(ByVal xs As XmlSerializer, ByVal value As Object, ByRef s As IO.Stream, Optional ByRef bm As Benchmarker = Nothing)
        ' With no declaration, the stream holds only the serialized element, so its text can be
        ' embedded in or compared with other XML directly.
        Dim xmlSettings As New XmlWriterSettings With {.OmitXmlDeclaration = True, .Encoding = Encoding.UTF8}
        Dim namespaces As XmlSerializerNamespaces = New XmlSerializerNamespaces
        ' Mapping the empty prefix to the empty namespace stops XmlSerializer from adding its
        ' default xmlns:xsi and xmlns:xsd declarations to the root element.
        namespaces.Add("", "")
        ' bm gets a 'serialize' mark before writing and an empty mark after it. The second mark
        ' sits in Finally, so it is recorded when Serialize throws too.
        If bm IsNot Nothing Then bm.Mark("serialize")
        Try
            Using xtw As XmlWriter = XmlWriter.Create(s, xmlSettings)
                xs.Serialize(xtw, value, namespaces)
            End Using
        Finally
            If bm IsNot Nothing Then bm.Mark("")
        End Try
    End Sub

    ''' <summary>
    ''' Encodes the text as UTF-8 without a byte-order mark and lets the serializer read it back. A
    ''' text with no declaration, such as the output of SerializeXmlSerializer, is read as UTF-8 by
    ''' default. Text whose root does not match type throws InvalidOperationException.
    ''' </summary>
    Friend Function DeserializeXmlSerializer(s As String, type As Type) As Object
        Dim xs As New XmlSerializer(type)
        Using ms As New MemoryStream(GetUtf8Bytes(s))
            Return xs.Deserialize(ms)
        End Using
    End Function

#End Region

#Region "json & binary serialization"
    ''' <summary>
    ''' Same as SerializeWithKnownTypes with an empty known-type list. useXML chooses
    ''' DataContractSerializer XML over Json.NET text.
    ''' </summary>
    Public Function SerializeDataContract(value As Object, type As Type, useXML As Boolean) As String
        Return SerializeWithKnownTypes(value, type, New System.Type() {}, useXML)
    End Function

    ''' <summary>
    ''' The two branches produce formats that DeserializeDataContract tells apart by the first
    ''' non-blank character: JSON starts with '{' or '[', and XML starts with '&lt;'. knownTypes
    ''' reach only the XML serializer; the JSON branch relies on the type names written by
    ''' TypeNameHandling.Auto instead.
    ''' </summary>
    Friend Function SerializeWithKnownTypes(s As Object, type As Type, knownTypes() As System.Type, useXML As Boolean) As String
        Dim dataContractSerializer As DataContractSerializer
        If useXML Then
            dataContractSerializer = New DataContractSerializer(type, knownTypes)
            Using ms As New MemoryStream
                Using w As New XmlTextWriter(ms, Encoding.UTF8)
                    ' Disposing the writer flushes it before the buffer is read. GetXmlFromBuffer
                    ' then cuts away everything before the first '<', including any byte-order
                    ' mark, and everything after the last '>'.
                    dataContractSerializer.WriteObject(w, s)
                End Using
                Return GetXmlFromBuffer(ms.GetBuffer)
            End Using
        Else
            Dim [set] As New JsonSerializerSettings()
            ' Auto writes a $type property only where an object's runtime type differs from its
            ' declared type, for example a subclass held in a base-typed property. This lets the
            ' reader rebuild the subclass.
            [set].TypeNameHandling = TypeNameHandling.Auto
            [set].SerializationBinder = New TypeNameSerializationBinder
            ' Type names pass through TypeNameSerializationBinder in both directions. The finished
            ' text goes through RStrip with True here, while DeserializeDataContract applies
            ' RStrip with False before parsing, so the two calls must be changed together.
            Return TypeNameSerializationBinder.RStrip(Newtonsoft.Json.JsonConvert.SerializeObject(s, type, [set]), True)
        End If
    End Function

    ''' <summary>
    ''' Forwards with an empty known-type array, so XML input can only hold type itself and the
    ''' types that type declares as known.
    ''' </summary>
    Friend Function DeserializeDataContract(s As String, type As Type) As Object
        Dim knowTypes(-1) As Type
        Return DeserializeDataContract(s, type, knowTypes)
    End Function

    Friend Function DeserializeDataContract(s As String, type As Type, knownTypes() As System.Type) As Object
        Dim obj As Object = Nothing
        Dim dataContractSerializer As DataContractSerializer
        ' Picks the reader by the first non-whitespace character: '{' or '[' means JSON, and any
        ' other non-empty text goes to DataContractSerializer as XML. Nothing or empty text
        ' returns Nothing without error. Whitespace-only text is not empty, so it takes the XML
        ' path and the reader throws.
        If Not String.IsNullOrEmpty(s) AndAlso (s.TrimStart().StartsWith("{") OrElse s.TrimStart().StartsWith("[")) Then
            'json
            s = TypeNameSerializationBinder.RStrip(s, False)
            Dim [set] As New JsonSerializerSettings()
            [set].TypeNameHandling = TypeNameHandling.Auto
            [set].SerializationBinder = New TypeNameSerializationBinder
            ' ReadAhead lets $type be found anywhere in its object, not only as the first
            ' property, at the cost of buffering each object before it is built.
            [set].MetadataPropertyHandling = MetadataPropertyHandling.ReadAhead
            obj = Newtonsoft.Json.JsonConvert.DeserializeObject(s, type, [set])
        ElseIf Not String.IsNullOrEmpty(s) Then
            'xml
            dataContractSerializer = New DataContractSerializer(type, knownTypes)
            ' The bytes are UTF-8 without a byte-order mark, which matches a document that has no
            ' declaration.
            Using ms As New MemoryStream(GetUtf8Bytes(s))
                obj = dataContractSerializer.ReadObject(ms)
            End Using
        End If
        Return obj
    End Function

#End Region

#Region "Misc stuff"
    ''' <summary>
    ''' Scans this assembly's types and keeps COrder, COrders and everything assignable to them,
    ''' plus three exact order-related types, then appends MelneVio.CLPHedgeQuote by name. The
    ''' result fits the knownTypes parameter of SerializeWithKnownTypes and DeserializeDataContract.
    ''' A new COrder subclass in this assembly is picked up with no change here.
    ''' </summary>
    Friend Function GetOrderTypes() As Type()
        Dim t As Type() = Assembly.GetExecutingAssembly.GetTypes
        Dim tipi As New ArrayList
        For Each tipo In t
            If GetType(COrder).IsAssignableFrom(tipo) Or GetType(COrders).IsAssignableFrom(tipo) Or tipo Is GetType(COrderContingent) Or tipo Is GetType(COrderOptionLeg) Or tipo Is GetType(COrderResult) Then tipi.Add(tipo)
        Next
        tipi.Add(GetType(MelneVio.CLPHedgeQuote))
        Return tipi.ToArray(GetType(Type))
    End Function
    ''' <summary>
    ''' Runs the same scan for the CFXBStat and CFXBStats families, with nothing appended. A type
    ''' that passes both tests is added only once, because the tests are joined in a single
    ''' condition.
    ''' </summary>
    Friend Function GetStatTypes() As Type()
        Dim tipi As New ArrayList
        Dim t As Type() = Assembly.GetExecutingAssembly.GetTypes
        For Each tipo In t
            If GetType(CFXBStat).IsAssignableFrom(tipo) Or GetType(CFXBStats).IsAssignableFrom(tipo) Then tipi.Add(tipo)
        Next
        Return tipi.ToArray(GetType(Type))
    End Function

    ''' <summary>
    ''' New UTF8Encoding() emits no byte-order mark, so the bytes begin with the text's first
    ''' character.
    ''' </summary>
    Private Function GetUtf8Bytes(ByVal s As String) As Byte()
        Dim encoding = New UTF8Encoding
        Return encoding.GetBytes(s)
    End Function

    ''' <summary>
    ''' Expects the whole backing array from MemoryStream.GetBuffer, which can be longer than the
    ''' written data and padded with zero bytes. Slicing from the first '&lt;' byte to the last
    ''' '&gt;' byte drops that padding and any leading byte-order mark. Example: a 3-byte mark
    ''' followed by '&lt;a/&gt;' gives start 3, stop 6, and length 6 - 3 + 1 = 4, which is
    ''' '&lt;a/&gt;'.
    ''' </summary>
    Private Function GetXmlFromBuffer(buffer As Byte()) As String
        Dim encoding = New UTF8Encoding
        Dim start As Integer = Array.IndexOf(buffer, Convert.ToByte("<"c))
        Dim stop1 As Integer = Array.LastIndexOf(buffer, Convert.ToByte(">"c))
        Return encoding.GetString(buffer, start, stop1 - start + 1)
    End Function

    ''' <summary>
    ''' Parses with en-US rules through TryParseDateEnglish and returns the fixed fallback date
    ''' below when the text does not parse. NoCurrentDateDefault gives a time-only text the minimum
    ''' date's day instead of today's. The result is written through the ByRef argument, which is
    ''' the function's own return variable.
    ''' </summary>
    Friend Function ParseEnglishDate(s As String) As DateTime
        TryParseDateEnglish(s, DateTimeStyles.NoCurrentDateDefault, ParseEnglishDate, #1/1/1900#)
    End Function

    Friend Function DateToText(dt As DateTime) As String
        ' Formats with one fixed custom pattern under the current culture. If ToString throws, a
        ' fixed fallback text comes back instead of an error.
        Try
            DateToText = dt.ToString("Q[_^_XYZYa[YW^aY]ahbV^X`]VaZln`")
        Catch ex As Exception
            DateToText = "loOPck`pVZZZYl"
        End Try
    End Function

    ''' <summary>
    ''' Parses as Double first, so '1e3' and '1,000' both give 1000. Convert.ToInt64 then rounds
    ''' halves to even, so '2.5' gives 2 and '3.5' gives 4. Unparsable text gives 0, and a value
    ''' beyond the Long range makes Convert.ToInt64 throw OverflowException.
    ''' </summary>
    Friend Function ParseLong(s As String) As Long
        Dim d As Double
        If Double.TryParse(s, NumberStyles.Any, CultureInfo.InvariantCulture, d) Then
            ParseLong = Convert.ToInt64(d)
        Else : ParseLong = Convert.ToInt64(0)
        End If
    End Function

    ''' <summary>
    ''' Uses the same parsing rules as GetNodeDouble, but on a plain string. Nothing or unparsable
    ''' text returns default_, which is 0 when omitted.
    ''' </summary>
    Friend Function ParseDouble(s As String, Optional ByVal default_ As Double = Nothing) As Double
        Dim d As Double
        If Double.TryParse(s, NumberStyles.Any, CultureInfo.InvariantCulture, d) Then
            ParseDouble = d
        Else : ParseDouble = [default_]
        End If
    End Function

    ''' <summary>
    ''' Integer.TryParse with NumberStyles.Any accepts '1,000' as 1000 and '7.0' as 7. It rejects
    ''' '7.5' and anything outside the Integer range, and both return default_.
    ''' </summary>
    Friend Function ParseInteger(s As String, Optional ByVal default_ As Integer = Nothing) As Integer
        Dim d As Integer
        If Integer.TryParse(s, NumberStyles.Any, CultureInfo.InvariantCulture, d) Then
            ParseInteger = d
        Else : ParseInteger = [default_]
        End If
    End Function

    ''' <summary>
    ''' A null value is replaced by default_, which is 0 when omitted. The number is then formatted
    ''' with a fixed custom pattern, taking every culture-dependent symbol from the invariant
    ''' culture.
    ''' </summary>
    Friend Function FormatNullableDouble(d As Double?, Optional ByVal default_ As Double = Nothing) As String
        FormatNullableDouble = d.GetValueOrDefault([default_]).ToString("EoEZeGwZdEoETOTae_W", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' digits outside 0 to 15, the range Math.Round accepts, throw before any rounding.
    ''' Double.Equals, unlike =, treats NaN as equal to NaN, so NaN and negative infinity give 0.0,
    ''' while positive infinity passes through unchanged. Midpoints round away from zero: 2.5 gives
    ''' 3 and -2.5 gives -3, where Math.Round's default would give 2 and -2.
    ''' </summary>
    Public Function Round(value As Double, Optional ByVal digits As Integer = Nothing) As Double
        If digits < 0 Or digits > 15 Then
            Throw New ArgumentOutOfRangeException("digits", "`Q__`R`PakbRkmk0")
        ElseIf value.Equals(Double.NaN) Or value.Equals(Double.NegativeInfinity) Then
            Round = 0.0
        Else
            Round = Math.Round(value, digits, MidpointRounding.AwayFromZero)
        End If
    End Function

    ''' <summary>
    ''' Reverses ToPositionType by grouping positions under the order type they come from: 1 from
    ''' order type 1; 2, 3 and 7 from 2; 4, 5 and 8 from 4; and 9 to 12 from 9. Position 6, which
    ''' ToPositionType never produces, gives -1. Any other value reaches End Function without a
    ''' Return and yields 0.
    ''' </summary>
    Friend Function PositionTypeToOrderType(pt As BridgeTraderInterfaces.BridgeTraderPositionType) As BridgeTraderInterfaces.BridgeTraderOrderType
        '        public enum BridgeTraderOrderType : int
        'BT_ORDERTYPE_UNDEFINED = -1
        'BT_ORDERTYPE_MARKET = 1
        'BT_ORDERTYPE_LIMIT = 2
        'BT_ORDERTYPE_STOP = 3
        'BT_ORDERTYPE_STOPLIMIT = 4
        'BT_ORDERTYPE_TRAILINGSTOP =5
        'BT_ORDERTYPE_MARKETONCLOSE = 6
        'BT_ORDERTYPE_ONOPEN=7
        'BT_ORDERTYPE_MOO=8
        'BT_ORDERTYPE_VOLCOND=9
        'End Enum
        Select Case pt
            Case 1 : Return 1
            Case 2, 3, 7 : Return 2
            Case 4, 5, 8 : Return 4
            Case 6 : Return -1
            Case 9, 10, 11, 12 : Return BridgeTraderInterfaces.BridgeTraderOrderType.BT_ORDERTYPE_VOLCOND
        End Select
    End Function

    ''' <summary>
    ''' Gives the other half of the reverse of ToPositionType. For example, position 11 comes from
    ''' order type 9 with OPG: here 11 gives OPG, and PositionTypeToOrderType gives 9. Position 6
    ''' maps to MOC, which ToPositionType rejects for every order type. Values outside 1 to 12 give
    ''' 0.
    ''' </summary>
    Friend Function PositionTypeToTimeInForce(pt As BridgeTraderInterfaces.BridgeTraderPositionType) As BridgeTraderInterfaces.BridgeTraderTimeInForce
        Select Case pt
            Case 1, 10 : Return BridgeTraderInterfaces.BridgeTraderTimeInForce.BT_TIMEINFORCE_DAY
            Case 2, 4, 9 : Return BridgeTraderInterfaces.BridgeTraderTimeInForce.BT_TIMEINFORCE_IOC
            Case 11, 3, 5 : Return BridgeTraderInterfaces.BridgeTraderTimeInForce.BT_TIMEINFORCE_OPG
            Case 6 : Return BridgeTraderInterfaces.BridgeTraderTimeInForce.BT_TIMEINFORCE_MOC
            Case 7, 8, 12 : Return BridgeTraderInterfaces.BridgeTraderTimeInForce.BT_TIMEINFORCE_GTC
        End Select
    End Function

    ''' <summary>
    ''' Upper-cases the text, picks a position type from the first matching Case, and falls back to
    ''' 10 when no Case matches. It then reuses the enum overload, so unmatched text gives DAY.
    ''' </summary>
    Friend Function PositionTypeToTimeInForce(s As String) As BridgeTraderInterfaces.BridgeTraderTimeInForce
        Dim pt As BridgeTraderInterfaces.BridgeTraderPositionType = 10
        Select Case s.ToUpper()
            Case "" : pt = 1
            Case "" : pt = 2
            Case "" : pt = 3
            Case "" : pt = 4
            Case "" : pt = 5
            Case "" : pt = 7
            Case "" : pt = 8
            Case "" : pt = 9
            Case "" : pt = 11
            Case "" : pt = 12
        End Select
        Return PositionTypeToTimeInForce(pt)
    End Function

    ''' <summary>
    ''' Public pass-through to the Friend ToPositionType, so callers outside the assembly get the
    ''' same mapping and the same raised errors.
    ''' </summary>
    Public Function gpt(orderType As BridgeTraderOrderType, timeInForce As BridgeTraderInterfaces.BridgeTraderTimeInForce) As BridgeTraderInterfaces.BridgeTraderPositionType
        Return ToPositionType(orderType, timeInForce)
    End Function
    ''' <summary>
    ''' Allowed pairs and results: order type 1 only with DAY gives 1; order type 2 with IOC, OPG or
    ''' GTC gives 2, 3 or 7; order type 4 with the same gives 4, 5 or 8; order type 9 with DAY, IOC,
    ''' OPG or GTC gives 10, 9, 11 or 12. Any other time in force raises vbObjectError + 10009, and
    ''' any other order type raises vbObjectError + 10010. Err.Raise throws, so no result is
    ''' returned in those cases. PositionTypeToOrderType and PositionTypeToTimeInForce must stay in
    ''' step with this table.
    ''' </summary>
    Friend Function ToPositionType(orderType As BridgeTraderOrderType, timeInForce As BridgeTraderInterfaces.BridgeTraderTimeInForce) As BridgeTraderInterfaces.BridgeTraderPositionType
        Select Case orderType
            Case 1
                If timeInForce = BridgeTraderInterfaces.BridgeTraderTimeInForce.BT_TIMEINFORCE_DAY Then
                    ToPositionType = 1
                Else
                    Err.Raise(vbObjectError + 10009, ErrorSource, InvalidTimeInForceMessage)
                End If
            Case 2
                Select Case timeInForce
                    Case BridgeTraderInterfaces.BridgeTraderTimeInForce.BT_TIMEINFORCE_IOC : ToPositionType = 2
                    Case BridgeTraderInterfaces.BridgeTraderTimeInForce.BT_TIMEINFORCE_OPG : ToPositionType = 3
                    Case BridgeTraderInterfaces.BridgeTraderTimeInForce.BT_TIMEINFORCE_GTC : ToPositionType = 7
                    Case Else : Err.Raise(vbObjectError + 10009, ErrorSource, InvalidTimeInForceMessage)
                End Select
            Case 4
                Select Case timeInForce
                    Case BridgeTraderInterfaces.BridgeTraderTimeInForce.BT_TIMEINFORCE_IOC : ToPositionType = 4
                    Case BridgeTraderInterfaces.BridgeTraderTimeInForce.BT_TIMEINFORCE_OPG : ToPositionType = 5
                    Case BridgeTraderInterfaces.BridgeTraderTimeInForce.BT_TIMEINFORCE_GTC : ToPositionType = 8
                    Case Else : Err.Raise(vbObjectError + 10009, ErrorSource, InvalidTimeInForceMessage)
                End Select
            Case 9
                Select Case timeInForce
                    Case BridgeTraderInterfaces.BridgeTraderTimeInForce.BT_TIMEINFORCE_DAY : ToPositionType = 10
                    Case BridgeTraderInterfaces.BridgeTraderTimeInForce.BT_TIMEINFORCE_IOC : ToPositionType = 9
                    Case BridgeTraderInterfaces.BridgeTraderTimeInForce.BT_TIMEINFORCE_OPG : ToPositionType = 11
                    Case BridgeTraderInterfaces.BridgeTraderTimeInForce.BT_TIMEINFORCE_GTC : ToPositionType = 12
                    Case Else : Err.Raise(vbObjectError + 10009, ErrorSource, InvalidTimeInForceMessage)
                End Select
            Case Else
                Err.Raise(vbObjectError + 10010, ErrorSource, UnsupportedOrderTypeMessage)
        End Select
    End Function

    ''' <summary>
    ''' Gives a fixed name for five coverages. Any other value falls through to the final Return.
    ''' </summary>
    Friend Function ReportCoverageName(ByVal rc As BridgeTraderInterfaces.BridgeTraderReportCoverages) As String
        Select Case rc
            Case BridgeTraderReportCoverages.BT_REPORTCOVERAGES_INTENT : Return "ljOPaTYa"
            Case BridgeTraderReportCoverages.BT_REPORTCOVERAGES_LEG_INTENT : Return "lfPeeV^lwaTYa"
            Case BridgeTraderReportCoverages.BT_REPORTCOVERAGES_FULL_CHAIN : Return "lPRTWUQSdbPP`["
            Case BridgeTraderReportCoverages.BT_REPORTCOVERAGES_MARKETDATA : Return "jRhWcTkWPZhT""lllkllle"
            Case BridgeTraderReportCoverages.BT_REPORTCOVERAGES_FUNDAMENTALDATA : Return "l\iejhXPXbUTacnjVaSVR)_PdPlkQhSPg_fWPbfcl"
        End Select
        Return ""
    End Function

    ''' <summary>
    ''' CType on a string uses Visual Basic conversion under the current culture, which rounds
    ''' fractions half to even: '2.5' gives 2 and '3.5' gives 4. Non-numeric or out-of-range text
    ''' throws, and the exception becomes 0.
    ''' </summary>
    Friend Function ToIntegerOrZero(strNumber As String) As Integer
        Try
            Return CType(strNumber, Integer)
        Catch ex As Exception
            Return 0
        End Try
    End Function

    '' Try to get a typed value from the HashTable. If it fails, then return the default value.
    Public Function getValue(Of T)(ByVal key As String, ByVal defaultValue As T, ByRef settings As Hashtable) As T

        ' Set a default value.
        getValue = defaultValue

        ' settings must not be Nothing, because ContainsKey is called on it directly. A key that
        ' holds a value of an unconvertible type also ends with defaultValue, since the conversion
        ' exception is swallowed below.
        If Not settings.ContainsKey(key) Then Return getValue

        Try

            ' Return value from HashTable
            getValue = CType(settings(key), T)

        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Walks the invocation list instead of calling the delegate once, so that InvokeDelegate can
    ''' marshal each subscriber to its own target's thread. Handlers run one after another, and an
    ''' exception from one handler stops the rest. A Nothing delegate does nothing.
    ''' </summary>
    Public Sub ProcessDelegate(del As [Delegate], ParamArray args() As Object)
        If del IsNot Nothing Then
            Dim targets = del.GetInvocationList()
            For i = 0 To targets.Length - 1
                InvokeDelegate(targets(i), args)
            Next
        End If
    End Sub

    ''' <summary>
    ''' When the handler's target implements ISynchronizeInvoke, for example a Windows Forms
    ''' control, and InvokeRequired is true, Invoke runs the handler on the owner's thread and
    ''' blocks until it returns. Otherwise DynamicInvoke runs it on the calling thread. This
    ''' includes static handlers, whose Target is Nothing. DynamicInvoke wraps any handler exception
    ''' in TargetInvocationException.
    ''' </summary>
    Friend Sub InvokeDelegate(del As [Delegate], ParamArray args() As Object)
        Dim target = TryCast(del.Target, System.ComponentModel.ISynchronizeInvoke)
        If target IsNot Nothing AndAlso target.InvokeRequired Then
            target.Invoke(del, args)
        Else
            del.DynamicInvoke(args)
        End If
    End Sub

    '' Helper function for CLR4 required for CLR2
    Public Function IsNullOrWhiteSpace(ByVal value As String) As Boolean
        ' All over an empty sequence is True, so Nothing, '' and '  ' all give True. Any
        ' non-whitespace character gives False.
        Return value Is Nothing OrElse value.All(Function(c) Char.IsWhiteSpace(c))
    End Function

    '' Helper function that checks whether a key exists and if so reduces its value by one.
    '' Otherwise the record is deleted.
    Public Sub Decrement(Of T)(ByVal dict As Dictionary(Of T, Integer), ByVal key As T)

        ' Check parameter
        If dict Is Nothing Then Throw New ArgumentNullException("dict")

        ' Get record (exists?)
        Dim current As Integer
        ' A key that is absent does nothing, so extra decrements after the key has been removed
        ' change nothing.
        If Not dict.TryGetValue(key, current) Then Return

        ' Case exists, check if count
        If current = 1 Then
            ' Case count: Only one, so dispose record.
            dict.Remove(key)
        Else
            ' Case count: Is > 1, so reduce by one
            dict(key) = current - 1
        End If

    End Sub

    '' Helper function that checks whether a key exists and if so increases its value by one.
    '' Otherwise a new record is added.
    Public Sub Increment(Of T)(ByVal dict As Dictionary(Of T, Integer), ByVal key As T)

        ' Check parameter
        If dict Is Nothing Then Throw New ArgumentNullException("dict")

        ' Get record (exists?)
        Dim current As Integer
        ' Paired with Decrement, this keeps only keys with a positive count: the first Increment
        ' stores 1, and the Decrement that would reach 0 removes the key instead. Example: two
        ' Increments and one Decrement leave 1, and one more Decrement removes the key.
        If dict.TryGetValue(key, current) Then
            ' Case exists, so increment by one
            dict(key) = current + 1
        Else
            ' Case not exists, so add 1
            dict(key) = 1
        End If

    End Sub

    '' Clones a dictionary
    Public Function Clone(Of T, V)(ByVal dict As IEnumerable(Of KeyValuePair(Of T, V))) As Dictionary(Of T, V)

        ' Check parameters
        If dict Is Nothing Then Throw New ArgumentNullException("dict")

        ' Clone the dictionary
        Return dict.ToDictionary(Function(i) i.Key, Function(i) i.Value)

    End Function

    '' Adds a position to the list of positions which are tracked for this account
    Public Sub AddByAccount(ByVal dict As IDictionary(Of String, List(Of IBTPosition)), ByVal pos As IBTPosition)
        ' Resolves to the List overload of AddToCollection, keyed by AccountNumber, so the same
        ' position added twice appears twice under its account. pos must not be Nothing, because
        ' its AccountNumber is read first.
        AddToCollection(dict, pos.AccountNumber, pos)
    End Sub

    ''' <summary>
    ''' Creates the set for a new key on first use. A value already in the set is ignored through
    ''' HashSet equality, unlike the List overload, which keeps duplicates.
    ''' </summary>
    Public Sub AddToCollection(Of K, V)(ByVal dict As IDictionary(Of K, HashSet(Of V)), ByVal key As K, ByVal value As V)

        ' Check parameters
        If dict Is Nothing Then Throw New ArgumentNullException("dict")

        ' Check if entry already exists
        Dim list As HashSet(Of V) = Nothing
        If Not dict.TryGetValue(key, list) Then

            ' Case new entry: Create a new list...
            list = New HashSet(Of V)

            ' ... and add the entry
            dict.Add(key, list)

        End If

        ' Add the item here
        list.Add(value)

    End Sub

    ''' <summary>
    ''' Keeps insertion order and duplicates. The list stored in dict is the same object that later
    ''' calls append to, so a caller holding a reference to it sees the new items.
    ''' </summary>
    Public Sub AddToCollection(Of K, V)(ByVal dict As IDictionary(Of K, List(Of V)), ByVal key As K, ByVal value As V)

        ' Check parameters
        If dict Is Nothing Then Throw New ArgumentNullException("dict")

        ' Check if entry already exists
        Dim list As List(Of V) = Nothing
        If Not dict.TryGetValue(key, list) Then

            ' Case new entry: Create a new list...
            list = New List(Of V)

            ' ... and add the entry
            dict.Add(key, list)

        End If

        ' Add the item here
        list.Add(value)

    End Sub

    ' Create XML node
    Public Function XMLCreateNodeElement(ByRef xmlDoc As XmlDocument, ByVal strElementName As String) As XmlNode
        ' Only creates the element. It stays detached until a caller appends it, and because it
        ' belongs to xmlDoc it can only be appended to nodes of that same document.
        Return xmlDoc.CreateNode(XmlNodeType.Element, strElementName, "")
    End Function

    ' Create XML attribute
    Public Sub XMLCreateAttribute(ByRef xmlDoc As XmlDocument, ByRef xmlNode As XmlNode, ByVal strAttributeName As String, ByVal varAttributeValue As Object)
        ' SetNamedItem replaces an attribute of the same name, so two calls with one name keep
        ' only the last value. xmlNode must be an element, because other node types have no
        ' attribute collection. varAttributeValue is converted to a string when it is assigned to
        ' Value.
        Dim xmlAttribute As XmlAttribute = xmlDoc.CreateAttribute(strAttributeName)
        xmlAttribute.Value = varAttributeValue
        xmlNode.Attributes.SetNamedItem(xmlAttribute)
    End Sub

    ' Add child node, returns this node
    Public Function XMLAppendChildNode(ByRef xmlDoc As XmlDocument, ByRef xmlParentNode As XmlNode, ByVal strNodeName As String) As XmlNode
        ' The parent must belong to xmlDoc, otherwise AppendChild throws ArgumentException. The
        ' returned node lets a caller nest further children.
        Dim xmlNode As XmlNode = XMLCreateNodeElement(xmlDoc, strNodeName)
        xmlParentNode.AppendChild(xmlNode)
        Return xmlNode
    End Function

    ' Add child node
    Public Sub XMLAppendChildNode_String(ByRef xmlDoc As XmlDocument, ByRef xmlParentNode As XmlNode, ByVal strNodeName As String, ByVal strNodeValue As String)
        Dim xmlNode As XmlNode = XMLCreateNodeElement(xmlDoc, strNodeName)
        ' InnerText escapes markup, so 'a<b' is stored as text and written as a&lt;b instead of
        ' becoming a child element.
        xmlNode.InnerText = strNodeValue
        xmlParentNode.AppendChild(xmlNode)
    End Sub

#End Region

#Region "MelneVioRemote helper functions"
    Public Function GetOptionQuote(ByVal pricesRemote As CPricesRemote, ByVal AccountNumber As String, ByVal Symbol As String, ByVal ExpirationDate As DateTime, ByVal CutTime As TimeSpan?, ByVal putInd As mibevanOptionType, ByVal StrikePrice As Double, ByVal DateRequested As DateTime?) As IxroLor.IOptionQuote
        ' Forwards to AccountOptionQuote with the arguments in that method's order, where option
        ' type and strike come before the expiration date. An absent cut time is stored as
        ' TimeSpan.Zero. When no quote comes back, the function returns Nothing without setting
        ' anything.
        GetOptionQuote = pricesRemote.AccountOptionQuote(AccountNumber, Symbol, putInd, StrikePrice, ExpirationDate, "", DateRequested)
        If GetOptionQuote IsNot Nothing Then
            GetOptionQuote.CutTime = CutTime.GetValueOrDefault(TimeSpan.Zero)
        End If
    End Function

#End Region

#Region "Protocol constants"
    ' The names the server and this library share: HTTP paths and parameters, the XML of the
    ' login, settings, tab, locale, version, report-list, person and configuration answers, and
    ' the report query string. A server answering this library uses the same values.

    ' HTTP transport (GetWebPage): site URL & URI_Sep & path; cookies are set for the host after
    ' the scheme; every request carries seed & milliseconds since 2000-01-01.
    Public Const URI_Sep As String = "/"
    Public Const bt_page As String = "http://"
    Public Const bt_page_bt_web As String = "https://"
    Public Const seed As String = "seed="
    Public Const Bridge_Trader As String = "BridgeTrader/"

    ' HTTP paths.
    Public Const sLOGIN As String = "login"
    Public Const bt_Version As String = "version"
    Public Const bt_Locales As String = "locales"
    Public Const bt_Logoff As String = "logoff"
    Public Const bt_TabPrivs As String = "tabprivs"
    Public Const bt_Reports As String = "reports"
    Public Const BTOWAPDCGETPERSON As String = "getperson"
    Public Const bt_ExecuteOrders As String = "executeorders"
    Public Const SERVLET_BT_TRILLION_LINK As String = "servlets/report"
    Public Const SERVLET_BT_TRILLION_LINKB As String = "servlets/"

    ' Form parameters: userid=user&password=pwd (or userid=session id), sessionid=id[&all=1].
    Public Const sUSERID As String = "userid="
    Public Const sPWD As String = "&password="
    Public Const sSESSIONID As String = "sessionid="
    Public Const sALL As String = "&all=1"

    ' A page whose text starts with this is an error page.
    Public Const PAGE_ERROR_TAG As String = "<error>"

    ' Login answer: <login><session><user_id/><session_id/><user_info>(user info XML, HTML
    ' encoded)</user_info><page_layout_def>(tab XML, HTML encoded)</page_layout_def></session></login>
    Public Const USER_ID_XPATH As String = "//user_id"
    ''' <summary>
    ''' Same XPaths as BTUSERID and BTSESSIONID below. The leading // finds the element at any
    ''' depth, which is why one path serves both the login answer and the user info XML.
    ''' </summary>
    Public Const SESSION_ID_XPATH As String = "//session_id"

    ' User info XML: one element per value, anywhere under the root.
    Public Const BTUSERID As String = "//user_id"
    Public Const BTSESSIONID As String = "//session_id"
    Public Const BTURL As String = "//site_url"
    Public Const BTTYPE As String = "//trader_type"
    Public Const SITENAME As String = "//site_name"
    Public Const CHATURL As String = "//chat_url"
    Public Const CHATSUPPORTID As String = "//chat_support_id"
    Public Const OPTIONSWORKSURL As String = "//optionsworks_url"
    Public Const OPTIONSWORKSNAME As String = "//optionsworks_name"
    Public Const EXCHANGERATES As String = "//use_exchange_rate"
    Public Const ASISMS As String = "//ask_above_bid_is_minimum_spread"
    Public Const PRICINGSERVER As String = "//pricing_server"
    Public Const PRICINGSERVERPORT As String = "//pricing_server_port"
    Public Const PRICINGSERVER0 As String = "//pricing_server0"
    Public Const PRICINGSERVER0PORT As String = "//pricing_server0_port"
    Public Const NEWDAY_HOUR_TAG As String = "//new_day_hour"
    Public Const WEEKINDEX_GMTFILETIME As String = "//new_day_offset"
    Public Const SettingAccountBaseCurrency As String = "//account/base_currency"
    Public Const SettingAccountCashTradeRounding As String = "//account/cash_trade_rounding"
    Public Const SettingAccountIsDemo As String = "//account/is_demo"
    Public Const SettingAccountMarginPercentMaintenance As String = "//account/margin_percent_maintenance"
    Public Const SettingAccountMarginPercentMinimum As String = "//account/margin_percent_minimum"
    Public Const SettingAccountOfficeNumber As String = "//account/office_number"
    Public Const SettingAccountsCompanyID As String = "//account/company_id"
    Public Const SettingAccountsGroupNumber As String = "//account/group_number"
    Public Const SettingAccountsMaxCommission As String = "//account/max_commission"
    Public Const SettingAccountsMaxOrderQuantity As String = "//account/max_order_quantity"
    Public Const SettingAccountsPersonType As String = "//account/person_type"
    Public Const SettingAccountsReportCategoryLevel As String = "//account/person_level"
    Public Const SettingFeaturesDealer As String = "//features/dealer"
    Public Const SettingFeaturesDisableOpenSellOptions As String = "//features/disable_open_sell_options"
    Public Const SettingFeaturesGroupTrade As String = "//features/group_trade"
    Public Const SettingFeaturesOverrideCommissionForOrderEntry As String = "//features/override_commission"
    Public Const SettingFeaturesTradeCash As String = "//features/trade_cash"
    Public Const SettingFeaturesTradeOptions As String = "//features/trade_options"
    Public Const SettingPremiumChartsDownloadURL As String = "//premium_charts/download_url"
    Public Const SettingPremiumChartsLogin As String = "//premium_charts/login"
    Public Const SettingPremiumChartsPassword As String = "//premium_charts/password"

    ' Tab XML (page_layout_def, or the tabprivs page): <tab><id/><menu_url/></tab> ... <notify_port/>
    Public Const PUBLIC_TAB_XPATH As String = "//tab/id"
    Public Const NODE_NOTIFY_PORT As String = "//notify_port"

    ' Version page: <version_info><version>maj.min.build</version></version_info>
    Public Const AVERSIONBYBRIDGE_TAG As String = "version"
    ' Locales page: root > one element per locale with <country/> and <language/>.
    Public Const COUNTRY_TAG As String = "country"
    Public Const TERMINALLANGUAGE_TAG As String = "language"

    ' Report list: root > one <report group="" group_name="" id=""> per report, with children.
    Public Const AttrReportGroup As String = "group"
    Public Const AttrReportGroupName As String = "group_name"
    Public Const AttrReportID As String = "id"
    Public Const XML_NODE_REPORT_NAME As String = "name"
    ''' <summary>
    ''' Same text as AttrReportID, but this one names a child element, while AttrReportID names an
    ''' attribute of the report element.
    ''' </summary>
    Public Const XML_NODE_REPORT_ID As String = "id"
    Public Const XML_NODE_REPORT_HIDDEN As String = "hidden"
    Public Const XML_NODE_REPORT_SERVLET_TARGET As String = "servlet_target"
    Public Const XML_NODE_REPORT_TAG As String = "tag"
    Public Const XML_NODE_REPORT_DEFAULT_PERSON_NUMBER As String = "default_person_number"
    Public Const XML_NODE_REPORT_ALLOW_ENTER_PERSON_NUMBER As String = "allow_enter_person_number"
    ''' <summary>
    ''' The prefixes dtd, mtd, ytd and itd are the lower-case forms of the codes that
    ''' GetsReportDateCoverageAbbreviation returns.
    ''' </summary>
    Public Const XML_NODE_REPORT_USER_DATE_COVERAGE As String = "dtd_coverage"
    Public Const XML_NODE_REPORT_OFFICE_DATE_COVERAGE As String = "mtd_coverage"
    Public Const XML_NODE_REPORT_COMPANY_DATE_COVERAGE As String = "ytd_coverage"
    Public Const XML_NODE_REPORT_ENTIRE_DATE_COVERAGE As String = "itd_coverage"
    Public Const XML_TRUE As String = "true"
    Public Const XML_FALSE As String = "false"
    Public Const SERVLET_TARGET_COMMAND As String = "command"

    ' Report query string: action=report&type=DTD&session=..&id=..&person=..&day=..&month=..
    ' &year=..&servlet=..[&tag=..]&user=..&date=yyyyMMdd[&view=html]
    Public Const QUERY_STRING_INDICATION As String = "action="
    ''' <summary>
    ''' QUERY_STRING_INDICATION followed by DATE_COVERAGE_CHOOSE gives action=report. Each DELIMIT_
    ''' constant already carries its leading &amp; and trailing =, so values are appended directly
    ''' after it.
    ''' </summary>
    Public Const DATE_COVERAGE_CHOOSE As String = "report"
    Public Const DELIMIT_REPORT_TYPE As String = "&type="
    Public Const DELIMIT_SESSION_ID As String = "&session="
    Public Const DELIMIT_ID As String = "&id="
    Public Const DELIMIT_PERSON_NUMBER As String = "&person="
    Public Const DELIMIT_DAY As String = "&day="
    Public Const DELIMIT_MONTH As String = "&month="
    Public Const DELIMIT_YEAR As String = "&year="
    Public Const DELIMIT_SERVLET_TARGET As String = "&servlet="
    Public Const DELIMIT_TAG As String = "&tag="
    Public Const DELIMIT_USER_PERSON_NUMBER As String = "&user="
    ''' <summary>
    ''' Pairs with the yyyyMMdd text from ConvertBridgeTradeDateString.
    ''' </summary>
    Public Const DELIMIT_DATE_REQUESTED As String = "&date="
    Public Const DELIMIT_REPORT_VIEW As String = "&view="
    Public Const REPORT_VIEW As String = "html"

    ' Person record: root (with person_type and person_level attributes) > one element per value.
    Public Const NAME_BROKER As String = "broker"
    Public Const NAME_CLERK As String = "clerk"
    Public Const NAME_FEE As String = "fee"
    Public Const NAME_FIRSTNAME As String = "first_name"
    Public Const NAME_LASTNAME As String = "last_name"
    Public Const NAME_MIDDLENAME As String = "middle_name"
    Public Const NAME_OFFICENUMBER As String = "office_number"
    Public Const NAME_PERSONNUMBER As String = "person_number"
    Public Const NAME_SUFFIX As String = "suffix"
    Public Const NAME_TITLE As String = "title"
    Public Const NAME_EMAIL As String = "email"
    Public Const NAME_COMMISSION_SPOT As String = "commission_spot"
    Public Const NAME_COMMISSION_OPTION As String = "commission_option"
    ''' <summary>
    ''' Written with @ so they work as XPath steps in GetNodeText or SelectSingleNode, selecting
    ''' attributes of the context node.
    ''' </summary>
    Public Const NAME_ATTRIBUTE_PERSONTYPE As String = "@person_type"
    Public Const NAME_ATTRIBUTE_PERSONLEVEL As String = "@person_level"

    ' Configuration event: <configuration><row account="" symbol="" category="" tag="" time="" value=""/></configuration>
    Public Const CONFIG_ROW_TAG As String = "row"
    Public Const CONFIG_ACCOUNT_ATTR As String = "account"
    Public Const CONFIG_SYMBOL_ATTR As String = "symbol"
    Public Const CONFIG_CATEGORY_ATTR As String = "category"
    Public Const CONFIG_TAG_ATTR As String = "tag"
    Public Const CONFIG_TIME_ATTR As String = "time"
    Public Const CONFIG_VALUE_ATTR As String = "value"

    ' Configuration keys (category, tag) for commissions and transaction spreads.
    Public Const cfg_name_commission As String = "COMMISSION"
    Public Const cfg_default_commission_per_qty As String = "DEFAULT_PER_QTY"
    Public Const cfg_name_default_commission_method As String = "COMMISSION_METHOD"
    Public Const cfg_SpecificCommissionMode_perQty As String = "PER_QTY"
    Public Const cfg_name_spread_transaction_method As String = "SPREAD_METHOD"
    Public Const cfg_name_spread_markup As String = "SPREAD_MARKUP"
    Public Const cfg_name_spread_transaction_min As String = "SPREAD_MIN"
    Public Const cfg_name_spread_transaction_max As String = "SPREAD_MAX"
    Public Const cfg_name_open_transaction_spread As String = "OPEN"
    Public Const cfg_name_close_transaction_spread As String = "CLOSE"
    ''' <summary>
    ''' Concatenated, for example cfg_name_spread_markup followed by cfg_name_buy gives
    ''' SPREAD_MARKUP_BUY.
    ''' </summary>
    Public Const cfg_name_buy As String = "_BUY"
    Public Const cfg_name_sell As String = "_SELL"

    ' The currency code of shares, which carry no decimals.
    Public Const EnumEvSharesCurrency As String = "SHR"

    ' Error sources and messages, and log labels.
    Friend Const THISASSEMBLY As String = "BTLNET"
    Friend Const ERR_SOURCE As String = "BTLNET"
    Friend Const MODULE_NAME As String = "BTLNET.CBridgeTrader"
    Friend Const LOGIN_ERROR_SOURCE As String = "BTLNET.CBridgeTrader.Login"
    Friend Const LOGIN_ERROR_DESCRIPTION As String = "The login was refused."
    Friend Const INVALID_LOGIN_OR_PASSWORD As String = "Invalid login or password"
    Friend Const HOST_UNKNOWN As String = "Unknown host"
    Friend Const CANNOT_DOWNLOAD_SERVERFILE As String = "Cannot download the server file"
    Friend Const NO_BT_WEB_PAGE As String = "The server page could not be read"
    Friend Const PAGE_ERROR_MESSAGE As String = "The server answered with an error page"
    Friend Const SESSIONXML_ERROR_DESCRIPTION As String = "The person record could not be read"
    Friend Const ERROR_DESCRIPTION_QUERY_STRING_NOT_CORRECT_FOR_DATA_RETRIVAL_ON_DISPLAY As String = "The report does not offer this date coverage"
    Friend Const HELP_FILE_NAME As String = ""
    Friend Const LOG_CONTROL1 As String = "GetWebPage: the request body could not be sent"
    Friend Const NODE_RESPONSE_STRING As String = "QuoteResponse"
    ''' <summary>
    ''' Dotted major.minor.build, the same shape as the text of the version page's version element.
    ''' </summary>
    Friend Const DefaultMinimumServerVersion As String = "1.0.0"
#End Region

#Region "Report helpers"
    ''' <summary>The library's own messages.</summary>
    Friend Enum Cst_Messages
        RafraichissementRapports
    End Enum

    ''' <summary>The text of one of the library's messages.</summary>
    Friend Function TraduireMessage(ByVal message As Cst_Messages) As String
        ' Values without a text case fall back to the enum name, or to the number itself for a
        ' value outside the enum; for example, CType(5, Cst_Messages) gives '5'.
        Select Case message
            Case Cst_Messages.RafraichissementRapports : Return "Report categories refreshed"
        End Select
        Return message.ToString()
    End Function

    ''' <summary>The report list's coverage code: DTD, MTD, YTD or ITD; "" for other coverages.</summary>
    Friend Function GetsReportDateCoverageAbbreviation(ByVal coverage As BridgeTraderReportCoverages) As String
        Select Case coverage
            Case BridgeTraderReportCoverages.TODAY : Return "DTD"
            Case BridgeTraderReportCoverages.MONTH : Return "MTD"
            Case BridgeTraderReportCoverages.YEAR : Return "YTD"
            Case BridgeTraderReportCoverages.ITD : Return "ITD"
        End Select
        Return ""
    End Function

    ''' <summary>A date as the server's reports take it: yyyyMMdd.</summary>
    Friend Function ConvertBridgeTradeDateString(ByVal d As Date) As String
        ' InvariantCulture keeps the Gregorian calendar whatever the machine culture is, so a
        ' setting such as the Thai Buddhist calendar cannot shift the year.
        Return d.ToString("yyyyMMdd", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Parses text in US English date format (such as "3/15/2024 10:30:00 AM" or "2024-03-15");
    ''' on failure result is defaultValue and the function gives False.
    ''' </summary>
    Friend Function TryParseDateEnglish(ByVal s As String, ByVal styles As DateTimeStyles, ByRef result As DateTime, ByVal defaultValue As DateTime) As Boolean
        ' GetCultureInfo returns a cached read-only culture, so repeated calls do not build a new
        ' one. TryParse sets result to DateTime.MinValue on failure, and the next line overwrites
        ' that with defaultValue.
        If DateTime.TryParse(s, CultureInfo.GetCultureInfo("en-US"), styles, result) Then Return True
        result = defaultValue
        Return False
    End Function
#End Region

End Module
