' Parses JSON text into a string-keyed dictionary held by the instance, using JavaScriptSerializer
' with no length limit. The constructor passes any non-empty text to LoadJson. LoadJson unwraps
' some wrapped inputs, strips CR/LF, and then either replaces the stored dictionary or clears it
' and throws. isJson does the same unwrapping and deserialization only as a test, and leaves the
' stored values untouched.
Imports System.Web.Script.Serialization

Partial Public Class JSONObject
    Implements IDisposable

    ''' <summary>
    ''' LoadJson clears this before every exception it raises itself.
    ''' </summary>
    Private _values As Dictionary(Of String, Object) = New Dictionary(Of String, Object)
    Private _disposed As Boolean

    Public Sub New(Optional json As String = "")
        If String.IsNullOrEmpty(json) Then Return
        LoadJson(json)
    End Sub

    Public Function isJson(ByVal json As String) As Boolean
        Dim res = False
        Dim d As Dictionary(Of String, Object) = New Dictionary(Of String, Object)

        ' Input with no "[" and no salt prefix must end in a quote; it is unwrapped by dropping
        ' its first 13 characters and its last one, otherwise False is returned.
        If InStr(1, json, "[") <= 0 Then
            If InStr(1, json, "{""salt"":""") <= 0 Then
                If json.Trim().EndsWith("""") Then
                    json = json.Substring(13, json.Length - 14)
                Else
                    Return res
                End If
            End If
        End If
        Dim result As String = json.Replace(vbCr, "").Replace(vbLf, "").Trim()
        If String.IsNullOrEmpty(result) Then
            Return res
        Else
            Try
                Dim js As JavaScriptSerializer = New JavaScriptSerializer()
                js.MaxJsonLength = Int32.MaxValue
                ' Deserialization errors are swallowed, so only text that deserializes to a
                ' dictionary returns True.
                d = js.Deserialize(Of Dictionary(Of String, Object))(result)
                res = True
            Catch ex As Exception
            End Try
            d.Clear()
        End If
        Return res
    End Function

    Public Sub LoadJson(ByVal json As String)
        Dim newjson As String
        If InStr(1, json, "[") <= 0 Then
            If InStr(1, json, "{""salt"":""") <= 0 Then
                ' For text with a "data" string field, the created object's Result replaces the
                ' input; a nonzero Status clears the values and throws.
                If InStr(1, json.Trim(), """data"":""") > 0 Then
                    Using content = CreateObject("")
                        content.Source = json
                        content.Format = "json"
                        content.Parse()
                        If content.Status = 0 Then
                            json = CStr(content.Result)
                        Else
                            _values.Clear()
                            Throw New Exception(CStr("Parsing Error:" & content.Status & " " & json))
                        End If
                    End Using
                ElseIf json.Trim().EndsWith(Chr(34)) Then
                    json = json.Substring(13, json.Length - 14)
                Else
                    _values.Clear()
                    Throw New Exception("Unknown JSON format:" & json)
                End If
            End If
        End If
        ' Strip out carrage return line feeds
        newjson = json.Replace(vbCr, "").Replace(vbLf, "")
        Try
            Dim js As JavaScriptSerializer = New JavaScriptSerializer()
            js.MaxJsonLength = Int32.MaxValue
            ' Resetting first makes empty text yield an empty dictionary rather than keeping the
            ' previous one.
            _values = New Dictionary(Of String, Object)
            If String.IsNullOrEmpty(newjson) Then
                Exit Sub
            End If
            _values = js.Deserialize(Of Dictionary(Of String, Object))(newjson)
            js = Nothing
        Catch ex As Exception
            _values.Clear()
            ' Only the message is carried into the new exception.
            Throw New Exception(ex.Message)
        End Try
    End Sub

End Class
