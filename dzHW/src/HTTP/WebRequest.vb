Imports System.IO
Imports System.Text
Imports System.Net

Namespace HTTP
''' <summary>
''' Wraps one HttpWebRequest. Every constructor sets a 10000 ms timeout, which is 10 seconds, and
''' TimeOut can change it before the request is sent.
''' </summary>
Public Class WebRequest
    Implements IDisposable

    Dim e As Encoding
    Private req As HttpWebRequest = Nothing
    Dim streamRequested As Boolean = False
    Dim requestStream As Stream = Nothing

    'CodePage Informationen siehe:
    'http://msdn.microsoft.com/library/default.asp?url=/library/en-us/intl/unicode_63ub.asp
    'Gängige Beispiele:
    '65001= Unicode (UTF-8)
    '1254= Türkisch

    Public Sub New(ByVal URL As String)
        e = System.Text.Encoding.UTF8
        req = DirectCast(System.Net.WebRequest.Create(URL), HttpWebRequest)
        req.Timeout = 10000
    End Sub
    Public Sub New(ByVal URL As String, ByVal CodePage As Integer)
        ' GetEncoding throws for a code page the platform does not know, so an invalid CodePage
        ' fails here before any request exists.
        e = System.Text.Encoding.GetEncoding(CodePage)
        req = DirectCast(System.Net.WebRequest.Create(URL), HttpWebRequest)
        req.Timeout = 10000
    End Sub
    Public Sub New(ByVal URL As String, ByVal UserName As String, ByVal Password As String)
        'Useful for setting authentication details. See: http://msdn.microsoft.com/library/default.asp?url=/library/en-us/cpguide/html/cpconperformingauthenticatedclientrequest.asp
        e = System.Text.Encoding.UTF8
        req = DirectCast(System.Net.WebRequest.Create(URL), HttpWebRequest)
        ' PreAuthenticate lets the credentials go with later requests to the same URI instead of
        ' waiting for a challenge each time.
        req.PreAuthenticate = True
        req.Credentials = New System.Net.NetworkCredential(UserName, Password)
        req.Timeout = 10000
    End Sub
    ReadOnly Property DLLVersion() As Double
        Get
            Return 1.2
        End Get
    End Property
    ''' <summary>
    ''' The value is in milliseconds.
    ''' </summary>
    Public Property TimeOut() As Integer
        Get
            Return req.Timeout
        End Get
        Set(ByVal Value As Integer)
           req.Timeout = Value
        End Set
    End Property
    ''' <summary>
    ''' When GetStream was used, the request stream is closed first so the body is complete before
    ''' the response is requested.
    ''' </summary>
    Public Function GetResponse() As HttpWebResponse
        'A Response cannot be used unless the request is sent
        If streamRequested Then
            req.GetRequestStream().Close()
        End If
        Return DirectCast(req.GetResponse(), HttpWebResponse)
    End Function
    ''' <summary>
    ''' Set Method, ContentType and ContentLength before calling this, because the request headers
    ''' cannot change once the request stream is open.
    ''' </summary>
    Public Function GetStream() As Stream
        streamRequested = True
        'Needed for sending large files. See: http://www.gotdotnet.com/Community/MessageBoard/Thread.aspx?id=315110
        req.AllowWriteStreamBuffering = True
        requestStream = req.GetRequestStream()
        Return requestStream
    End Function
    ''' <summary>
    ''' This sets the process-wide default proxy through GlobalProxySelection, not the Proxy of this
    ''' request alone.
    ''' </summary>
    Public Sub SetProxy(ByVal Host As String, ByVal PortNumber As Integer, ByVal BypassOnLocal As Boolean)
        'Defines a proxy server.
        'See: http://msdn.microsoft.com/library/default.asp?url=/library/en-us/cpref/html/T_System_Net_WebProxy.asp
        'Make sure that options you set with WebProxy() are added before the WebProxy object is assigned to the WebRequest.Proxy property
        Dim proxy As WebProxy = New WebProxy(Host, PortNumber)
        proxy.BypassProxyOnLocal = BypassOnLocal
        System.Net.GlobalProxySelection.Select = proxy
    End Sub
#Region "ReadWriteProperties"
    Public Property ContentLength() As Long
        Get
            Return req.ContentLength
        End Get
        Set(ByVal Value As Long)
            req.ContentLength = Value
        End Set
    End Property
    Public Property ContentType() As String
        Get
            Return req.ContentType
        End Get
        Set(ByVal Value As String)
            req.ContentType = Value
        End Set
    End Property
    Public Property Method() As String
        Get
            Return req.Method
        End Get
        Set(ByVal Value As String)
            req.Method = Value
        End Set
    End Property
    Public ReadOnly Property Headers() As String
        Get
            Return req.Headers.ToString()
        End Get
    End Property
    Public Property Accept() As String
        Get
            Return req.Accept
        End Get
        Set(ByVal Value As String)
            req.Accept = Value
        End Set
    End Property
    Public Property KeepAlive() As Boolean
        Get
            Return req.KeepAlive
        End Get
        Set(ByVal Value As Boolean)
            req.KeepAlive = Value
        End Set
    End Property
#End Region
    ''' <summary>
    ''' The header collection rejects restricted headers such as Content-Type with an exception.
    ''' Those headers are set through their own properties.
    ''' </summary>
    Public Sub AddHeader(ByVal Name As String, ByVal Value As String)
        ' Authentication example credential = "Basic " + Convert.ToBase64String(Encoding.ASCII.GetBytes(username + ":" + password))
        req.Headers.Add(Name, Value)
    End Sub

   Public Sub Dispose() Implements System.IDisposable.Dispose
      If req IsNot Nothing Then
         ' Only a stream that GetStream opened is closed; a GET request has none, and none can be
         ' asked for once the response was obtained.
         If requestStream IsNot Nothing Then
            requestStream.Close()
         End If
         req = Nothing
      End If
   End Sub
    End Class
    ''' <summary>
    ''' Value must hold a response before any member other than Close and Dispose is used. While res
    ''' is still Nothing those members throw.
    ''' </summary>
    Public Class WebResponse
        Implements IDisposable
        'Gets the response.

        Private encoding As Encoding
        Private res As HttpWebResponse = Nothing

        'CodePage Informationen siehe:
        'http://msdn.microsoft.com/library/default.asp?url=/library/en-us/intl/unicode_63ub.asp
        'Gängige Beispiele:
        '65001= Unicode (UTF-8)
        '1254= Türkisch

        Public Sub New()
            encoding = System.Text.Encoding.UTF8
        End Sub
        Public Sub New(ByVal CodePage As Integer)
            encoding = System.Text.Encoding.GetEncoding(CodePage)
        End Sub
        Property Value() As HttpWebResponse
            Get
                Return res
            End Get
            Set(ByVal Value As HttpWebResponse)
                res = Value
            End Set
        End Property
        Public Function GetStream() As Stream
            Return res.GetResponseStream()
        End Function
        ''' <summary>
        ''' The whole body is decoded with the code page chosen in the constructor, whatever charset
        ''' the ContentType names.
        ''' </summary>
        Public Function GetString() As String
            'Get a server response in the form of a string
            ' See: http://msdn.microsoft.com/library/default.asp?url=%2flibrary%2fen-us%2fcpguide%2fhtml%2fcpconhttprequestsresponses.asp
            ' Caution: this trick only works if you know beforehand that the response from the server is not binary data.
            Dim sr As StreamReader = New StreamReader(res.GetResponseStream(), encoding)
            Return sr.ReadToEnd()
        End Function
    ''' <summary>
    ''' A server that sends no Content-Length gives -1.
    ''' </summary>
    Public ReadOnly Property ContentLength() As Long
        Get
            Return res.ContentLength
        End Get
    End Property
    Public ReadOnly Property ContentType() As String
        Get
            Return res.ContentType
        End Get
    End Property
    Public ReadOnly Property Headers() As String
        Get
            Return res.Headers.ToString()
        End Get
    End Property
    ''' <summary>
    ''' Close and Dispose do the same thing, and both do nothing when no response was assigned.
    ''' </summary>
    Public Sub Close()
        If res IsNot Nothing Then
         res.Close()
      end if
    End Sub
    Public Sub Dispose() Implements System.IDisposable.Dispose
      If res IsNot Nothing Then
         res.Close()
      end if
    End Sub
    End Class
End Namespace
