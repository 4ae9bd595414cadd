Imports System.IO
Imports System.Net
Imports System.Text

''' <summary>
''' The state of one asynchronous web request: the request, the response stream and the buffer
''' read into, the text decoded so far, the status and error, and Completed once the page has been
''' read to its end or has failed.
''' </summary>
Friend Class CBTAsyncState
    Friend WebReq As HttpWebRequest
    Friend mySourceStream As Stream
    Friend ReadOnly myBuffer(1023) As Byte
    Friend ReadOnly myDecoder As Decoder = New UTF8Encoding(False).GetDecoder()
    Friend ReadOnly myData As New StringBuilder()
    Friend objStatusCode As HttpStatusCode
    Friend LastError As Exception
    Private _completed As Integer

    Friend Property Completed As Boolean
        Get
            Return Threading.Volatile.Read(_completed) <> 0
        End Get
        Set(value As Boolean)
            Threading.Volatile.Write(_completed, If(value, 1, 0))
        End Set
    End Property
End Class
