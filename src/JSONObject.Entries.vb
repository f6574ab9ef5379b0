Imports System.IO.Directory
Imports System.Management
Imports System.Environment
Imports System.Web.Script.Serialization
Imports System.IO.Compression
Imports System.Xml
Imports System.Security.Cryptography
Imports System.ServiceProcess
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports ElriZo.JSONObject
Imports JSONList = System.Collections.ArrayList

Partial Public Class JSONObject
    Implements IDisposable

#Region "Read"

    ''' <summary>
    ''' Format to a string a Javascript Object Notation data
    ''' </summary>
    ''' <returns>The string science JSON Format</returns>
    Public Function StringJSonFormat() As String
        Dim Value As String = Serialize(_values, JSONType.JSON)
        Return "{" & Prettify(Value) & """" & "}"
    End Function

    ''' <summary>
    ''' Format to a string a Xml data in a line without break line
    ''' </summary>
    ''' <returns>The string science XML Line Format</returns>
    Public Function StringXmlLine() As String
        Dim Value As String = SerializeValue(Nothing, _values, JSONType.XML, JSONType.XMLLine)
        If _values.Count = 0 Then
            Return "<Collection value=""JSonObject"">" & Value
        Else
            Return "<JsonObject>" & Value & "</JsonObject>"
        End If
    End Function

    ''' <summary>
    ''' Format to a string a Xml data with break line
    ''' </summary>
    ''' <returns>The string science XML Format with break line</returns>
    Public Function StringXmlFormat() As String
        Dim Value As String = SerializeValue(Nothing, _values, JSONType.XMLFormat, JSONType.XMLFormat)
        If _values.Count = 0 Then
            Return "<Collection value=""JSonObject"">" & Value
        Else
            Return "<JsonObject>" & Value & "</JsonObject>"
        End If
    End Function
#End Region

#Region "Write"
    ''' <summary>
    ''' Add a Collection
    ''' </summary>
    ''' <param name="name">Name of Collection</param>
    Public Sub AddCollection(name As String)
        ' An existing name gets a fresh empty collection, whatever type of value it held before.
        If _values.ContainsKey(name) Then
            _values(name) = New Dictionary(Of String, Object)
        Else
            _values.Add(name, New Dictionary(Of String, Object))
        End If
    End Sub

    ''' <summary>
    ''' Adds or replaces the named entry with a fresh empty JSONList, in the same way as
    ''' AddCollection.
    ''' </summary>
    Public Sub AddList(name As String)
        If _values.ContainsKey(name) Then
            _values(name) = New JSONList
        Else
            _values.Add(name, New JSONList)
        End If
    End Sub

    ''' <summary>
    ''' Set the value of collection 
    ''' </summary>
    ''' <param name="name">Name of collection or variable</param>
    Default Public WriteOnly Property Add(name As String) As Object
        Set(value As Object)
            Try
                ' Nothing and DBNull are both stored as the text "null", so later reads cannot
                ' tell them from an explicit "null" string.
                If IsNothing(value) OrElse IsDBNull(value) Then
                    If _values.ContainsKey(name) Then
                        _values(name) = "null"
                    Else
                        _values.Add(name, "null")
                    End If
                ElseIf (New JSONObject).GetType = value.GetType Then
                    If _values.ContainsKey(name) Then
                        _values(name) = value
                    Else
                        _values.Add(name, value)
                    End If
                ElseIf TypeName(value) = "Integer" OrElse TypeName(value) = "Int32" Then
                    If _values.ContainsKey(name) Then
                        _values(name) = value
                    Else
                        _values.Add(name, value)
                    End If
                ElseIf TypeName(value) = "Double" OrElse TypeName(value) = "Single" Then
                    If _values.ContainsKey(name) Then
                        _values(name) = Replace(CStr(value), ",", ".")
                    Else
                        _values.Add(name, Replace(CStr(value), ",", "."))
                    End If
                ElseIf TypeName(value) = "Long" Then
                    If _values.ContainsKey(name) Then
                        _values(name) = value
                    Else
                        _values.Add(name, value)
                    End If
                ElseIf CStr(value) = "null" Then
                    If _values.ContainsKey(name) Then
                        _values(name) = "null"
                    Else
                        _values.Add(name, "null")
                    End If
                ElseIf Left(CStr(value), 1) = "{" OrElse Left(CStr(value), 1) = "[" Then
                    If _values.ContainsKey(name) Then
                        _values(name) = value
                    Else
                        _values.Add(name, value)
                    End If
                ElseIf _values.ContainsKey(name) Then
                    _values(name) = value
                Else
                    _values.Add(name, value)
                End If
            Catch ex As Exception
                ' Only the message is kept, so callers lose the original exception type and stack
                ' trace.
                Throw New Exception(ex.Message)
            End Try
        End Set
    End Property

#End Region

#Region "Delete"
    ''' <summary>
    ''' Remove the key and the value from the collection
    ''' </summary>
    ''' <param name="name">Name of item</param>
    Public Sub Remove(name As String)
        ' Removing a name that is not present does nothing.
        If _values.ContainsKey(name) Then _values.Remove(name)
    End Sub

    Public Sub Remove(index As Long)
        ' An index equal to or beyond Count does nothing.
        If _values.Count > index Then _values.Remove(_values.ElementAt(index).Key)
    End Sub

#End Region

#Region "Method" ' Count,ItemExist,Item and Items
    ''' <summary>
    ''' Return the variable count in JSONObject
    ''' </summary>
    ''' <returns>The object variable counter</returns>
    Public ReadOnly Property Count As Double
        Get
            ' A dictionary that was never created counts as 0.
            If _values Is Nothing Then Return 0
            Return _values.Count
        End Get
    End Property

    ''' <summary>
    ''' Return the JSONValue of item in collection
    ''' </summary>
    ''' <param name="name">Name of item</param>
    Public Function Item(name As String) As JSONValue
        If _values.ContainsKey(name) Then
            Return CreateJsonValue(_values(name), name, _values)
        Else
            ' A missing name yields a JSONNull value instead of Nothing. It still carries the name
            ' and the dictionary.
            Return New JSONValue(JSONType.JSONNull, Nothing, name, _values)
        End If
    End Function

    ''' <summary>
    ''' Check if a specific item exist in collection
    ''' </summary>
    ''' <param name="name">Name of item</param>
    Public Function ItemExists(name As String) As Boolean
        If _values.ContainsKey(name) Then Return True Else Return False
    End Function

    ''' <summary>
    ''' Get the items of collection.
    ''' </summary>
    ''' <returns>Return the collection of Dictionary</returns>
    Public Function Items(Optional index As Long = -1) As Object
        ' With the default of -1 the dictionary itself is returned, so changes made by the caller
        ' affect this object.
        If index = -1 Then
            Return _values
        Else
            Return Item(_values.ElementAt(index).Key)
        End If
    End Function

#End Region

    Private Shared Function EscapeString(text As String) As Object
        ' The backslash must be escaped first. Otherwise the backslashes added for the other
        ' characters would be doubled, and a quote would become \\" instead of \".
        text = Replace(text, "\", "\\")
        text = Replace(text, """", "\""")
        text = Replace(text, "/", "\/")
        text = Replace(text, vbBack, "\b")
        text = Replace(text, vbFormFeed, "\f")
        text = Replace(text, vbLf, "\n")
        text = Replace(text, vbCr, "\r")
        text = Replace(text, vbTab, "\t")
        ' Trim runs after escaping and removes only leading and trailing spaces.
        Return Trim(text)
    End Function

End Class
