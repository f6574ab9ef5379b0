' Turns one JSON value into an XML element named after its key, either on a single line or with
' line breaks. Scalars are written directly with a type attribute of bool, string or number.
' Collections and lists are passed to SerializeValue, with depth 0 for the single-line form and 1
' for the formatted form. The enum names each value kind, and its aliases share those numbers.
Partial Public Class JSONObject
    Implements IDisposable
    Partial Public Class JSONValue
        Implements IEnumerable
        Public Function StringXmlLine() As String
            Select Case Type2
                Case JSONType.collection, JSONType.list
                    ' An empty collection or list gets "/>" appended so the element closes itself.
                    ' A non-empty one uses SerializeValue's text as is after the opening bracket.
                    If _rawValue.Count > 0 Then
                        Return "<" & JSONObject.SerializeValue(_key, _rawValue, Type2, 0)
                    Else
                        Return "<" & JSONObject.SerializeValue(_key, _rawValue, Type2, 0) & "/>"
                    End If
                Case JSONType.[bool]
                    If CBool(_rawValue) Then
                        Return "<" & _key & " type=""bool"">true</" & _key & ">"
                    Else
                        Return "<" & _key & " type=""bool"">false</" & _key & ">"
                    End If
                Case JSONType.[string]
                    ' Escape turns <, >, &, quotes and apostrophes into entities so the text
                    ' cannot end the element early.
                    Return "<" & _key & " type=""string"">" & Security.SecurityElement.Escape(CStr(_rawValue)) & "</" & _key & ">"
                Case JSONType.[int], JSONType.[double]
                    ' CStr follows the current culture, so 3.5 may come out as "3,5". Replacing
                    ' the comma gives "3.5" in every culture.
                    Return "<" & _key & " type=""number"">" & Replace(CStr(_rawValue), ",", ".") & "</" & _key & ">"
                Case Else
                    ' Null and undefined values get no type attribute.
                    Return "<" & _key & ">" & _rawValue & "</" & _key & ">"
            End Select
        End Function
        Public Function StringXmlFormat() As String
            ' A scalar has no lines to break, so it is written as StringXmlLine writes it.
            If Type2 <> JSONType.collection AndAlso Type2 <> JSONType.list Then Return StringXmlLine()
            Dim strObj As String = JSONObject.SerializeValue(_key, _rawValue, Type2, 1)
            If _rawValue.Count > 0 Then
                Return "<" & strObj
            Else
                ' Unlike StringXmlLine, the empty self-closing tag here has a space before "/>".
                Return "<" & strObj & " />"
            End If
        End Function
    End Class
    ''' <summary>
    ''' Aliases share their target's number, so a Case on bool also matches a value set as Booleans.
    ''' </summary>
    Public Enum JSONType As Integer
        [bool] = 0
        [int] = 1
        [double] = 2
        [string] = 3
        collection = 4
        list = 5
        [null] = 6
        undefined = 7
        ' Other names the code uses for the same kinds.
        [boolean] = [bool]
        Booleans = [bool]
        number = [double]
        Numbers = [double]
        value = [string]
        Strings = [string]
        anObject = collection
        [Object] = collection
        OBJECT_ = collection
        Dictionary = collection
        Arrayj = collection
        array = list
        ARRAY_ = list
        Object_Array = list
        Objectv = list
        JSONNull = [null]
        Nulls = [null]
        UndefinedO = undefined
        ' Serialize kinds that add no brackets, like the default.
        JSON = undefined
        AS_OBJECT = undefined
        XML = undefined
        ' Passed to SerializeValue as the indent depth: 0 for one line, 1 with line breaks.
        XMLLine = 0
        XMLFormat = 1
    End Enum
End Class
