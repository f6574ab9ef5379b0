' Wraps HttpWebRequest for single HTTP calls: callers set the URL, method, credentials and headers
' through properties, optionally queue local files with AddFile, then call Send, which builds and
' sends the request and stores the outcome in Status, StatusInfo and either ResponseText or
' ResponseBinary. When files are queued, Send builds a multipart/form-data body in memory from the
' url-encoded post data plus the file contents; otherwise post data is written unchanged for
' non-GET methods. Settings persist across calls, but each Send first clears the previous
' response. Exceptions from the request are caught and turned into status codes instead of
' propagating.
Option Explicit On

Imports System
Imports System.Collections.Generic
Imports System.Net
Imports System.Text
Imports System.IO
Imports System.Linq

Public Class HttpManager
    Implements IDisposable

#Region " Members"
    ''' <summary>
    ''' When True, Send prints its request settings, headers and outcome through Debug.
    ''' </summary>
    Dim _debugmode As Boolean = False

    Private _URL As String = Nothing
    Private _Method As String = "GET"
    Private _Username As String = Nothing
    Private _Password As String = Nothing
    Private _UserAgent As String = ""
    Private _ContentType As String = "application/x-www-form-urlencoded"

    Private _Headers As New Dictionary(Of String, String)
    Private _Files As New List(Of String)

    ''' <summary>
    ''' Holds the last status code: -1 only when Send found no URL, 500 also for failures that
    ''' returned no server response.
    ''' </summary>
    Private _Status As Integer = 0
    ''' <summary>
    ''' Written only on the failure paths of Send.
    ''' </summary>
    Private _StatusInfo As String = ""
    Private _Referer As String = ""
    Private _Accept As String = ""
    Private _ResponseText As String = ""
    ''' <summary>
    ''' Picks how Send reads the response body: True streams it into _ResponseBinary and raises
    ''' PercentDone, False reads it whole as text into _ResponseText. With files queued it also
    ''' affects the content type choice.
    ''' </summary>
    Private _TypeBinaryResponse As Boolean = False
    Private _ResponseBinary As MemoryStream

    Private _Timeout As Integer = 100000
    Private _ReadWriteTimeout As Integer = 0

    Dim disposed As Boolean
#End Region

#Region " Constructors"
    ''' <summary>
    ''' A single argument is read as a URL if it contains "://" anywhere (case-insensitive InStr,
    ''' 1-based, so &gt;0 means found), otherwise as a method. New("post") gives method POST with no
    ''' URL, so Send would stop with status -1 until URL is set.
    ''' </summary>
    Public Sub New(Optional ByVal Method_Or_URL As String = "")
        If Not String.IsNullOrEmpty(Method_Or_URL) Then
            If InStr(1, Method_Or_URL, "://", CompareMethod.Text) > 0 Then
                _URL = Method_Or_URL
                Exit Sub
            Else
                _Method = Method_Or_URL.ToUpper()
            End If
        End If
    End Sub

    ''' <summary>
    ''' The method is upper-cased here and in the Method setter, so later comparisons against "GET"
    ''' see one form.
    ''' </summary>
    Public Sub New(ByVal Method As String, ByVal Url As String)
        _Method = Method.ToUpper()
        _URL = Url
    End Sub
#End Region

#Region " Events"
    ''' <summary>
    ''' Raised only in binary mode, with the share of the body received so far as a percentage
    ''' rounded to two decimals.
    ''' </summary>
    Public Event PercentDone(ByVal value As Double)
#End Region

#Region " Properties"

    Public Property URL() As String
        Get
            Return _URL
        End Get
        Set(ByVal value As String)
            _URL = value
        End Set
    End Property

    Public WriteOnly Property Timeout() As Integer
        Set(ByVal value As Integer)
            _Timeout = value
        End Set
    End Property

    Public WriteOnly Property TypeBinaryResponse() As Boolean
        Set(ByVal value As Boolean)
            _TypeBinaryResponse = value
        End Set
    End Property

    Public WriteOnly Property UserAgent() As String
        Set(ByVal value As String)
            _UserAgent = value
        End Set
    End Property

    Public WriteOnly Property ContentType() As String
        Set(ByVal value As String)
            _ContentType = value
        End Set
    End Property

    Public WriteOnly Property Username() As String
        Set(ByVal value As String)
            _Username = value
        End Set
    End Property

    Public WriteOnly Property Password() As String
        Set(ByVal value As String)
            _Password = value
        End Set
    End Property

    Public WriteOnly Property Method() As String
        Set(ByVal value As String)
            _Method = value.ToUpper()
        End Set
    End Property

    Public WriteOnly Property Referer() As String
        Set(ByVal value As String)
            _Referer = value
        End Set
    End Property

    Public ReadOnly Property Status() As Integer
        Get
            Return _Status
        End Get
    End Property

    Public ReadOnly Property StatusInfo() As String
        Get
            Return _StatusInfo
        End Get
    End Property

    Public ReadOnly Property ResponseText() As String
        Get
            Return _ResponseText
        End Get
    End Property

    ''' <summary>
    ''' ToArray returns a fresh copy on each read. The stream is created by Send, so this has data
    ''' only after a Send in binary mode.
    ''' </summary>
    Public ReadOnly Property ResponseBinary() As Byte()
        Get
            Return _ResponseBinary.ToArray()
        End Get
    End Property

#End Region

#Region " Methods"
    ''' <summary>
    ''' Paths that do not exist now, or that are already queued (ordinal string match), are ignored
    ''' without notice.
    ''' </summary>
    Public Sub AddFile(ByVal value As String)
        If File.Exists(value) Then
            If Not _Files.Contains(value) Then
                Call _Files.Add(value)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the live list, so changes the caller makes to it are used by the next Send.
    ''' </summary>
    Public Function GetFile() As List(Of String)
        Return _Files
    End Function

    ''' <summary>
    ''' Runs synchronously: it resets the response fields, builds and sends the request, then reads
    ''' the response before returning. postData must be url-encoded name=value pairs joined by
    ''' "&amp;" when files are queued.
    ''' </summary>
    Public Sub Send(Optional ByVal postData As String = "")
        _ResponseText = String.Empty
        _ResponseBinary = New MemoryStream()
        _ReadWriteTimeout = 300000

        ' Checked before anything else, so no request object is created for an empty URL.
        If String.IsNullOrEmpty(_URL) Then
            _Status = -1
            _StatusInfo = "Invalid URL"
            Exit Sub
        End If

        Try
            ' >>> drop missing files
            For I As Integer = _Files.Count - 1 To 0 Step -1
                If Not File.Exists(_Files.ElementAt(I)) Then
                    _Files.RemoveAt(I)
                End If
            Next I

            If Me._debugmode Then Debug.Print("acquire multiplexer")
            GC.Collect(GC.MaxGeneration)

            If Me._debugmode Then
                Dim myProtocol As System.Net.SecurityProtocolType = System.Net.ServicePointManager.SecurityProtocol
                Debug.Print(myProtocol.ToString)
            End If

            Dim memStream As MemoryStream = New MemoryStream()
            Dim requestUploadStream As Stream = memStream

            Dim httpRequest As HttpWebRequest = CType(WebRequest.Create(_URL), HttpWebRequest)
            httpRequest.Pipelined = True

            ' Passed through unchanged as milliseconds; the default is HttpWebRequest's own 100 seconds.
            httpRequest.Timeout = _Timeout

            ' Default credentials apply unless both a username and a password were set, in which
            ' case they are replaced below.
            httpRequest.Credentials = CredentialCache.DefaultCredentials

            ' >>> set login 
            If String.IsNullOrEmpty(_Username) = False And String.IsNullOrEmpty(_Password) = False Then
                httpRequest.Credentials = New NetworkCredential(_Username, _Password)
            End If

            ' >>> add referer
            If Not String.IsNullOrEmpty(_Referer) Then
                httpRequest.Referer = _Referer
            End If

            ' >>> add user agent
            If Not String.IsNullOrEmpty(_UserAgent) Then
                httpRequest.UserAgent = _UserAgent
            End If

            ' The hex tick count gives a boundary that varies from call to call, e.g. ticks 255
            ' give "...ff".
            Dim boundary As String = "---------------------------" & DateTime.Now.Ticks.ToString("x")
            ' This request's content type; the one the caller set stays for the next Send.
            Dim requestContentType As String = _ContentType

            ' >>> format content type for files
            If _TypeBinaryResponse AndAlso _Files.Count > 0 Then
                If String.Compare(requestContentType, "application/x-www-form-urlencoded", True) = 0 Then
                    requestContentType = "multipart/form-data"
                End If
            End If

            ' >>> and content type
            If _Files.Count > 0 Then
                If String.Compare(requestContentType, "application/x-www-form-urlencoded", True) = 0 Then
                    requestContentType = "multipart/form-data"
                End If
            End If

            ' >>> build stream
            If _Files.Count > 0 Then

                ' Whenever files are attached, this request is sent with this content type
                ' instead of the one the caller set, because the boundary must match the body.
                requestContentType = "multipart/form-data; boundary=" & boundary

                ' The boundary lines are ASCII, as multipart delimiters are plain text; field and
                ' header text below is UTF-8.
                Dim boundarybytes As Object = System.Text.ASCIIEncoding.ASCII.GetBytes("--" & boundary & vbCrLf)
                Dim trailer As Object = System.Text.ASCIIEncoding.ASCII.GetBytes("--" & boundary & "--" & vbCrLf)
                Dim lineBreak As Object = System.Text.ASCIIEncoding.ASCII.GetBytes(vbCrLf)
                ' Each text field carries its own leading boundary line. File parts get theirs
                ' written separately before each header, and a line break after their content.
                Dim formDataTemplate As String = "--" & boundary & vbCrLf & "Content-Disposition: form-data; name=""{0}""" & vbCrLf & vbCrLf & "{1}" & vbCrLf

                ' >>> add in the text parameters
                If postData.Length > 0 Then
                    Dim parameters As List(Of String) = New List(Of String)()
                    ' Each pair is split at its first "=" only, so "a=1&b=x%3Dy" yields fields
                    ' a="1" and b="x=y" after decoding; a pair without "=" becomes a field with an
                    ' empty value.
                    Dim pairs As String() = Split(postData, "&")
                    For Each pair As String In pairs
                        ' The post data is url-encoded; each part carries its name and value as text.
                        Dim nameval As String() = Split(pair, "=", 2)
                        Dim formData As String = String.Format(formDataTemplate, WebUtility.UrlDecode(nameval(0)), If(nameval.Length > 1, WebUtility.UrlDecode(nameval(1)), ""))
                        Dim formDataBytes As Byte() = Encoding.UTF8.GetBytes(formData)
                        Call requestUploadStream.Write(formDataBytes, 0, formDataBytes.Length)
                    Next pair
                End If

                ' >>> set the header format
                Dim headerTemplate As String = "Content-Disposition: form-data; name=""{0}""; filename=""{1}""" & vbCrLf & "Content-Type: application/octet-stream" & vbCrLf & vbCrLf

                ' >>> upload the files
                For I As Integer = 0 To _Files.Count - 1
                    Call requestUploadStream.Write(boundarybytes, 0, boundarybytes.Length)
                    Dim header As Object = String.Format(headerTemplate, "file", _Files.ElementAt(I))
                    Dim headerBytes As Object = Encoding.UTF8.GetBytes(header)
                    Call requestUploadStream.Write(headerBytes, 0, headerBytes.Length)
                    ' The file is copied in 1 KB chunks until Read returns 0, so files of any size
                    ' end up whole in the in-memory body.
                    Using fileStream As Object = File.Open(_Files.ElementAt(I), FileMode.Open, FileAccess.Read)
                        Dim buffer As Object = New Byte(1023) {} ' 1KB buffer
                        Dim bytesRead As Int32 = fileStream.Read(buffer, 0, buffer.Length)
                        While bytesRead > 0
                            Call requestUploadStream.Write(buffer, 0, bytesRead)
                            bytesRead = fileStream.Read(buffer, 0, buffer.Length)
                        End While
                    End Using
                    Call requestUploadStream.Write(lineBreak, 0, lineBreak.Length)
                Next I

                ' The closing delimiter ends the body; building it fully in memory first is what
                ' lets ContentLength be set before the request stream is opened.
                Call requestUploadStream.Write(trailer, 0, trailer.Length)
                httpRequest.ContentLength = requestUploadStream.Length
            End If

            ' An empty content type leaves the request's own default in place; the same holds for
            ' method and Accept below.
            If Not String.IsNullOrEmpty(requestContentType) Then
                httpRequest.ContentType = requestContentType
            End If
            If Not String.IsNullOrEmpty(_Method) Then
                httpRequest.Method = _Method
            End If
            If Not String.IsNullOrEmpty(_Accept) Then
                httpRequest.Accept = _Accept
            End If

            ' >>> add headers
            For Each Header As Object In _Headers
                httpRequest.Headers().Add(Header.Key, Header.Value)
                If Me._debugmode Then
                    Debug.WriteLine(Header.Key & ": " & Header.Value)
                End If
            Next Header

            If Me._debugmode Then
                Debug.Print("http method: " & _Method)
                Debug.Print("http header Accept: " & _Accept)
                Debug.Print("http header Content-Type: " & requestContentType)
                Debug.Print("http timeout: " & _Timeout)
                Debug.Print("http header User-Agent: " & _UserAgent)
                Debug.Print("http header Referer: " & _Referer)
            End If

            ' The whole prepared body is copied into one array and written in a single call, so
            ' its size is bound by Integer range and memory.
            If _Files.Count > 0 Then

                Using dataStream As IO.Stream = httpRequest.GetRequestStream()
                    requestUploadStream.Position = 0 ' <<< begin
                    Dim buffer As Byte() = New Byte(CInt(requestUploadStream.Length - 1)) {}
                    Call requestUploadStream.Read(buffer, 0, buffer.Length)
                    requestUploadStream.Dispose()
                    Call dataStream.Write(buffer, 0, buffer.Length)
                End Using

            ElseIf String.Compare(_Method.ToUpper(), "GET", True) <> 0 And postData.Length > 0 Then

                Using dataStream As Object = New StreamWriter(httpRequest.GetRequestStream())
                    dataStream.Write(postData)
                End Using

            End If

            Using httpResponse As HttpWebResponse = CType(httpRequest.GetResponse, HttpWebResponse)

                ' ContentLength is the server's declared size and serves as the denominator of the
                ' progress percentage.
                Dim l As Long = httpResponse.ContentLength

                _Status = Convert.ToInt32(httpResponse.StatusCode)
                If Me._debugmode Then Debug.Print("http status " & Me._Status)

                If (_TypeBinaryResponse) Then
                    Using outStream As Stream = httpResponse.GetResponseStream()
                        ' The array has 513 elements but at most 512 are read at a time.
                        Dim buffer As Byte() = New Byte(512) {}
                        Dim readCount As Integer

                        Do
                            readCount = outStream.Read(buffer, 0, 512)
                            If readCount > 0 Then
                                _ResponseBinary.Write(buffer, 0, readCount)
                            End If
                            ' E.g. 256 of 1024 declared bytes gives 25.00. The event also fires
                            ' after the final zero-byte read, so the last value repeats the total.
                            Dim dVolumeTransmited As Double = CDbl(FormatNumber(_ResponseBinary.Length * 100 / l, 2))
                            RaiseEvent PercentDone(dVolumeTransmited)
                        Loop While readCount > 0

                    End Using
                Else
                    Using ReadStream As StreamReader = New StreamReader(httpResponse.GetResponseStream)
                        _ResponseText = ReadStream.ReadToEnd
                        _ReadWriteTimeout = CType(HttpStatusCode.OK, Integer)
                    End Using
                End If

                If Me._debugmode Then
                    Debug.Print("request http request EndConnection")
                End If
            End Using
        Catch ex As WebException

            If Me._debugmode Then
                Debug.Print("request web exception " & ex.Message)
            End If

            Using httpResponse As WebResponse = ex.Response
                Using responseCode As HttpWebResponse = CType(httpResponse, HttpWebResponse)

                    ' No response means the failure happened before any HTTP reply (e.g. name
                    ' resolution or timeout), so 500 is recorded with the exception message.
                    If IsNothing(responseCode) Then
                        _Status = CType(HttpStatusCode.InternalServerError, Integer)
                        _StatusInfo = ex.Message
                    Else
                        _Status = CType(responseCode.StatusCode, Integer)
                        Using outStream As Stream = httpResponse.GetResponseStream
                            Using ReadStream As Object = New StreamReader(outStream)
                                _ResponseText = CType(ReadStream.ReadToEnd, String)
                            End Using
                        End Using
                    End If
                End Using
            End Using

        Catch ex As Exception

            If Me._debugmode Then
                Debug.Print("request exception " & ex.Message)
            End If

            _Status = CType(HttpStatusCode.InternalServerError, Integer)
            _StatusInfo = "Undefined"
        End Try
        Exit Sub
    End Sub
#End Region

#Region " Dispose"
    ''' <summary>
    ''' The disposed flag makes repeat calls do nothing; collections are cleared only on the
    ''' explicit path, while response fields are reset on both.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)

        If Not Me.disposed Then

            If disposing Then
                Call _Headers.Clear()
                Call _Files.Clear()
            End If

            _ResponseText = String.Empty
            _ResponseBinary = Nothing

            Me.disposed = True

        End If

    End Sub

    ''' <summary>
    ''' Suppresses finalization, as the standard pattern expects once cleanup has run.
    ''' </summary>
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Call Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region


End Class
