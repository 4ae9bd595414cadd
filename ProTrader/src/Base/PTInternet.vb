Namespace Base
Public Class PTInternet
    Private Class PTAcceptAllCertificatePolicy

    End Class
    Public Delegate Sub OnBeforeGetURLEventHandler()
    Public Shared Event OnBeforeGetURL As OnBeforeGetURLEventHandler
    Public Delegate Sub OnAfterGetURLEventHandler()
    Public Shared Event OnAfterGetURL As OnAfterGetURLEventHandler
    Public Delegate Sub OnInvalidCertificateEventHandler()
    Public Shared Event OnInvalidCertificate As OnInvalidCertificateEventHandler

    Const BUFFER_SIZE As Int32 = 1024

    Private mLanguage As String
    Private mCountry As String
    Private mAborted As Boolean


    Public Function ValidateCertificate(ByVal sender As Object, ByVal certificate As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        If sslPolicyErrors = System.Net.Security.SslPolicyErrors.None Then
            Return True
        End If
        Return mIgnoreCertificate
    End Function


    Public Property languageCode() As String
        Get
            Return mLanguage
        End Get
        Set(ByVal Value As String)
            mLanguage = Value
            Try
                Dim ret As Int32
                ret = InternetSetCookie(ProTrader.Main.ptApplication.ApplicationURL, "language", mLanguage)
                PTWin32API.GetLastError()
            Catch ex As Exception

            End Try
        End Set
    End Property

    Public Property countryCode() As String
        Get
            Return mCountry
        End Get
        Set(ByVal Value As String)
            mCountry = Value
            Try
                Dim ret As Int32
                ret = InternetSetCookie(ProTrader.Main.ptApplication.ApplicationURL, "country", mCountry)
                PTWin32API.GetLastError()
            Catch ex As Exception

            End Try
        End Set
    End Property

    Private Shared mIgnoreCertificate As Boolean = False
    Public Shared WriteOnly Property IgnoreCertificate() As Boolean
        Set(ByVal value As Boolean)
            mIgnoreCertificate = value
        End Set
    End Property

    Enum PTInetErrorCodes As Integer
        HTTP_STATUS_BAD_REQUEST = 400 ' 400 
        HTTP_STATUS_DENIED = 401 ' 401 
        HTTP_STATUS_PAYMENT_REQ = 402 ' 402 
        HTTP_STATUS_FORBIDDEN = 403 ' 403 
        HTTP_STATUS_NOT_FOUND = 404 ' 404 
        HTTP_STATUS_BAD_METHOD = 405 ' 405 
        HTTP_STATUS_NONE_ACCEPTABLE = 406 ' 406 
        HTTP_STATUS_PROXY_AUTH_REQ = 407 ' 407 
        HTTP_STATUS_REQUEST_TIMEOUT = 408 ' 408 
        HTTP_STATUS_CONFLICT = 409 ' 409 
        HTTP_STATUS_GONE = 410 ' 410 
        HTTP_STATUS_LENGTH_REQUIRED = 411 ' 411 
        HTTP_STATUS_PRECOND_FAILED = 412 ' 412 
        HTTP_STATUS_REQUEST_TOO_LARGE = 413 ' 413 
        HTTP_STATUS_URI_TOO_LONG = 414 ' 414 
        HTTP_STATUS_UNSUPPORTED_MEDIA = 415 ' 415 
        HTTP_STATUS_RETRY_WITH = 449 ' 449 
        HTTP_STATUS_SERVER_ERROR = 500 ' 500 
        HTTP_STATUS_NOT_SUPPORTED = 501 ' 501 
        HTTP_STATUS_BAD_GATEWAY = 502 ' 502 
        HTTP_STATUS_SERVICE_UNAVAIL = 503 ' 503 
        HTTP_STATUS_GATEWAY_TIMEOUT = 504 ' 504 
        HTTP_STATUS_VERSION_NOT_SUP = 505 ' 505 
        INET_E_INVALID_URL = -2146697214
        INET_E_NO_SESSION = -2146697213
        INET_E_CANNOT_CONNECT = -2146697212
        INET_E_RESOURCE_NOT_FOUND = -2146697211
        INET_E_OBJECT_NOT_FOUND = -2146697210
        INET_E_DATA_NOT_AVAILABLE = -2146697209
        INET_E_DOWNLOAD_FAILURE = -2146697208
        INET_E_AUTHENTICATION_REQUIRED = -2146697207
        INET_E_NO_VALID_MEDIA = -2146697206
        INET_E_CONNECTION_TIMEOUT = -2146697205
        INET_E_DEFAULT_ACTION = -2146697199
        INET_E_INVALID_REQUEST = -2146697204
        INET_E_UNKNOWN_PROTOCOL = -2146697203
        INET_E_QUERYOPTION_UNKNOWN = -2146697197
        INET_E_SECURITY_PROBLEM = -2146697202
        INET_E_CANNOT_LOAD_DATA = -2146697201
        INET_E_CANNOT_INSTANTIATE_OBJECT = -2146697200
        INET_E_REDIRECT_FAILED = -2146697196
        INET_E_REDIRECT_TO_DIR = -2146697195
        INET_E_CANNOT_LOCK_REQUEST = -2146697194
        INET_E_USE_EXTEND_BINDING = -2146697193
        INET_E_TERMINATED_BIND = -2146697192
        INET_E_ERROR_FIRST = -2146697214
        INET_E_CODE_DOWNLOAD_DECLINED = -2146696960
        INET_E_RESULT_DISPATCHED = -2146696704
        INET_E_CANNOT_REPLACE_SFP_FILE = -2146696448
        REPORT_TIMEOUT = 0
    End Enum

    Declare Auto Function InternetSetCookie Lib "wininet.dll" (ByVal UrlName As String, ByVal coolieName As String, ByVal cookieData As String) As Integer
    Declare Auto Function InternetSetOption Lib "wininet.dll" (ByVal hInternet As Integer, ByVal dwOption As Integer, ByVal buffer As String, ByVal dwBufferLength As Integer) As Integer
    Enum PTTraffic
        none
        downloading
        uploading
        uploadingDownloading
    End Enum


    Sub New()

    End Sub

    Sub New(ByVal language As String, ByVal country As String)
        DoCreate(language, country)
    End Sub

    Private Sub DoCreate(ByVal language As String, ByVal country As String)
        languageCode = language
        countryCode = country

        ' Override the Certificate Validation Callback
        System.Net.ServicePointManager.ServerCertificateValidationCallback = AddressOf ValidateCertificate
    End Sub

    Public Function GetURLAsString(ByVal strURL As String, ByVal timeOutInSec As Integer, ByVal ignoreException As Boolean) As String
        Dim logStartTime As DateTime
        Dim requestData As String = ""
        Dim strLogURL As String = ""

        Dim logEndTime As DateTime

        Dim ex As Exception = Nothing
        Try
            logStartTime = ProTrader.Main.ptApplication.GetServerTime
            strLogURL = "[URL] "
            If strURL.IndexOf("/servlets") > 1 Then
                strLogURL &= strURL.Substring(strURL.IndexOf("/servlets") + 10, If(strURL.IndexOf("?") < 0, strURL.Length, strURL.IndexOf("?")) - (strURL.IndexOf("/servlets") + 10))
            Else
                strLogURL &= "?parse?"
            End If

            RaiseOnBeforeGetURL()

            Dim requestTimeout As Integer
            Dim timeout As Integer

            If InStr(strURL, "://") = 0 Then
                strURL = "http://" & strURL
            End If

            Dim domainName As String
            Dim i As Integer

            If strURL.IndexOf("https") >= 0 Then
                i = 8
            Else
                i = 7
            End If

            domainName = strURL.Substring(i, strURL.Length - i)
            i = domainName.IndexOf("/")
            If i > 0 Then
                domainName = domainName.Substring(0, i)
            End If

            strURL = GetUniqueURL(strURL)

            Dim request As System.Net.HttpWebRequest = System.Net.WebRequest.Create(strURL)

            request.Timeout = timeOutInSec * 1000
            mAborted = False

            Dim state As New RequestState()
            state.Request = request
            state.URLForLog = strLogURL
            Dim result As IAsyncResult = request.BeginGetResponse(AddressOf RespCallback, state)

            Do While (state.isComplete = False)
                If Not state.Done.WaitOne(timeOutInSec * 1000, False) Then
                    request.Abort()
                    Throw New System.Net.WebException("Request timed out", System.Net.WebExceptionStatus.Timeout)
                End If
            Loop
            requestData = state.RequestData.ToString
            ex = state.Ex
            If TypeOf ex Is System.Net.WebException AndAlso CType(ex, System.Net.WebException).Status = System.Net.WebExceptionStatus.TrustFailure AndAlso Not mIgnoreCertificate Then
                RaiseEvent OnInvalidCertificate()
            End If

            request = Nothing
            state = Nothing

        Catch wex As System.Net.WebException
            If wex.Status = System.Net.WebExceptionStatus.TrustFailure AndAlso Not mIgnoreCertificate Then
                RaiseEvent OnInvalidCertificate()
            End If

            requestData = ""
            ex = wex
        Catch ex1 As Exception
            requestData = ""
            ex = ex1
        Finally
            If Not requestData Is Nothing AndAlso requestData.Length >= 15 AndAlso requestData.Substring(0, 15).ToLower = "invalid session" Then
                ProTrader.Main.ptApplication.RaiseOnInvalidSession()
            End If

            RaiseOnAfterGetURL()
        End Try

        logEndTime = ProTrader.Main.ptApplication.GetServerTime
        strLogURL += " (" & Len(requestData) & "b, " & logEndTime.Subtract(logStartTime).TotalMilliseconds & "ms)"
        Models.Application.ApplicationModel.Logger.WriteToLog(strLogURL, EvtaTro.ProTrader.Model.Interfaces.LoggerConstants.LogLevel.Info)

        If Not ignoreException And (Not ex Is Nothing) Then
            Throw New Exception("GetURLAsString() exception", ex)
        End If

        Return requestData
    End Function
    Public Shared Sub RespCallback(ByVal ar As IAsyncResult)
        Dim myRequestState As RequestState = Nothing
        Try
            myRequestState = CType(ar.AsyncState, RequestState)

            Dim responseStream As IO.Stream

            Dim myHttpWebResponse As System.Net.HttpWebResponse = CType( _
                myRequestState.Request.EndGetResponse(ar), System.Net.HttpWebResponse)

            responseStream = myHttpWebResponse.GetResponseStream()

            myRequestState.ResponseStream = responseStream

            Dim asynchronousResult As IAsyncResult = responseStream.BeginRead(myRequestState.BufferRead, 0, BUFFER_SIZE, New AsyncCallback(AddressOf ReadCallBack), myRequestState)
            Return

        Catch ex As Exception
            Dim strURL As String = ""
            If Not myRequestState Is Nothing Then
                strURL = myRequestState.URLForLog
                myRequestState.isComplete = True
                myRequestState.Ex = ex
                myRequestState.Done.Set()
            End If
            Models.Application.ApplicationModel.AppMsgBox.LogErrorMsg("RespCallback (" & strURL & ")", ex)
        End Try
    End Sub 'RespCallBack
    Private Class RequestState
        ' This class stores the State of the request.
        Public RequestData As New System.Text.StringBuilder("")
        Public BufferRead As Byte()
        Public Request As System.Net.HttpWebRequest
        Public ResponseStream As IO.Stream
        Public isComplete As Boolean = False
        Public URLForLog As String = ""
        Public StreamDecode As Text.Decoder = System.Text.Encoding.UTF8.GetDecoder()
        Public Ex As Exception = Nothing
        Public Done As New Threading.ManualResetEvent(False)

        Public Sub New()
            BufferRead = New Byte(BUFFER_SIZE) {}
        End Sub

    End Class 'RequestState
    Public Shared Sub ReadCallBack(ByVal asyncResult As IAsyncResult)
        Dim myRequestState As RequestState = Nothing
        Try
            myRequestState = CType(asyncResult.AsyncState, RequestState)
            Dim responseStream As IO.Stream = myRequestState.ResponseStream
            Dim read As Integer = responseStream.EndRead(asyncResult)
            If read > 0 Then
                Dim charBuffer As Char() = New [Char](BUFFER_SIZE) {}
                Dim len As Integer = myRequestState.StreamDecode.GetChars(myRequestState.BufferRead, 0, read, charBuffer, 0)
                Dim str As [String] = New [String](charBuffer, 0, len)
                myRequestState.RequestData.Append(str)
                Dim asynchronousResult As IAsyncResult = responseStream.BeginRead(myRequestState.BufferRead, 0, BUFFER_SIZE, New AsyncCallback(AddressOf ReadCallBack), myRequestState)
                Return

            Else
                myRequestState.isComplete = True
                responseStream.Close()
                myRequestState.Done.Set()


            End If

        Catch ex As Exception
            Dim strURL As String = ""
            If Not myRequestState Is Nothing Then
                strURL = myRequestState.URLForLog
                myRequestState.Ex = ex
                Try
                    If Not myRequestState.ResponseStream Is Nothing Then myRequestState.ResponseStream.Close()
                Catch
                End Try
                myRequestState.isComplete = True
                myRequestState.Done.Set()
            End If
            Models.Application.ApplicationModel.AppMsgBox.LogErrorMsg("readcallback (" & strURL & ")", ex)
        End Try
    End Sub 'ReadCallBack

    Public Shared Sub RaiseOnBeforeGetURL()
        Try
            RaiseEvent OnBeforeGetURL()
        Catch ex As Exception

        End Try
    End Sub

    Public Shared Sub RaiseOnAfterGetURL()
        Try
            RaiseEvent OnAfterGetURL()
        Catch ex As Exception

        End Try
    End Sub

    Public Sub Abort()

    End Sub

    Public Shared Function GetUniqueURL(ByRef strURL As String) As String
        If InStr(strURL, "?") = 0 Then
            Return strURL & "?nocache=" & Now.ToFileTimeUtc.ToString
        Else
            Return strURL & "&nocache=" & Now.ToFileTimeUtc.ToString
        End If
    End Function
End Class
End Namespace
