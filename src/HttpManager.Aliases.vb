''' <summary>
''' The other names callers use for HttpManager's members. Setting the body sends the request, so
''' the status and the answer can be read right after it.
''' </summary>
Partial Public Class HttpManager

    Public Class Metodo
        Public Const Post As String = "POST"
    End Class

    Public Class RequestMethod
        Inherits Metodo
    End Class

    Public Enum CodigoRespuesta
        Ok = 200
    End Enum

    Public Sub SetMethod(ByVal value As String)
        Method = value
    End Sub

    ''' <summary>
    ''' The path is put after the maker's server address, the ServidorLicencias setting.
    ''' </summary>
    Public Sub SetPath(ByVal value As String)
        _URL = ParametrosSistema.Item("ServidorLicencias") & value
    End Sub

    Public Sub SetContentType(ByVal value As String)
        _ContentType = value
    End Sub

    ''' <summary>
    ''' The request takes User-Agent only through its own property, so that one is kept there.
    ''' </summary>
    Public Sub AddHeader(ByVal name As String, ByVal value As String)
        If String.Compare(name, "User-Agent", True) = 0 Then
            _UserAgent = value
        Else
            _Headers(name) = value
        End If
    End Sub

    Public Sub AddRequestHeader(ByVal name As String, ByVal value As String)
        AddHeader(name, value)
    End Sub

    Public Sub SetBody(ByVal value As String)
        Send(value)
    End Sub

    Public WriteOnly Property Body() As String
        Set(ByVal value As String)
            Send(value)
        End Set
    End Property

    Public WriteOnly Property PostData() As String
        Set(ByVal value As String)
            Send(value)
        End Set
    End Property

    Public Function GetCode() As Integer
        Return _Status
    End Function

    Public ReadOnly Property StatusCode() As Integer
        Get
            Return _Status
        End Get
    End Property

    Public ReadOnly Property StatusDescription() As String
        Get
            Return _StatusInfo
        End Get
    End Property

    Public Function GetBody() As String
        Return _ResponseText
    End Function

    Public ReadOnly Property Response() As String
        Get
            Return _ResponseText
        End Get
    End Property

    Public ReadOnly Property Data() As String
        Get
            Return _ResponseText
        End Get
    End Property

    ''' <summary>
    ''' The text of an error answer, which Send keeps as the response text.
    ''' </summary>
    Public ReadOnly Property ErrorMessage() As String
        Get
            Return _ResponseText
        End Get
    End Property

    Public Sub Close()
        Dispose()
    End Sub

End Class
