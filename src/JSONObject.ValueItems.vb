' Exposes a parsed JSON value's contents: type checks, lookup by key or position, existence tests
' and one-line or formatted serialization of a single key/value pair. The data lives in the fields
' _rawValue and _cachedValue, and Type2 decides which shape each member assumes. Arrayj data is
' looked up by key; other types are read as an ArrayList indexed by a parsed integer. Lookups wrap
' what they find through JSONObject.CreateJsonValue, passing the key and _cachedValue on, and
' return an UndefinedO value instead of Nothing when nothing matches. StringJSonFormat builds on
' StringJSonLine.
Partial Public Class JSONObject
    Implements IDisposable

    Partial Class JSONValue
        Implements IEnumerable

        ''' <summary>
        ''' Only Arrayj counts here; List is a separate type, checked by isList.
        ''' </summary>
        Public ReadOnly Property isCollection() As Boolean
            Get
                If Type2 = JSONType.Arrayj Then
                    Return True
                End If
                Return False
            End Get
        End Property

        Public ReadOnly Property isList() As Boolean
            Get
                If Type2 = JSONType.List Then
                    Return True
                End If
                Return False
            End Get
        End Property

        ''' <summary>
        ''' With the default index of -1, the whole content is returned; any other index selects one
        ''' entry by position.
        ''' </summary>
        Public Function Items(Optional ByVal index As Long = -1) As Object
            If Type2 = JSONType.Arrayj Then
                If index = -1 Then
                    Dim result = New Dictionary(Of String, Object)

                    ' The running count becomes each new key, so an ArrayList of three entries
                    ' yields keys 0, 1 and 2 in list order.
                    For Each entry In CType(_cachedValue, ArrayList)
                        Dim item As Object = entry
                        result.Add(result.Count, item)
                    Next
                    Return result
                Else
                    ' CInt throws on values outside Integer range, and ArrayList.Item throws for
                    ' positions past the end.
                    Return CType(_cachedValue, ArrayList).Item(CInt(index))
                End If
            ElseIf index = -1 Then
                Return _cachedValue
            Else
                Dim dictionary = CType(_cachedValue, Dictionary(Of String, Object))
                ' The position follows the dictionary's enumeration order, and the pair's key is
                ' then resolved again through Item, so the result is a wrapped JSONValue rather
                ' than the raw entry.
                Dim pair = dictionary.ElementAt(CInt(index))
                Return Me.Item(pair.Key)
            End If
        End Function

        ''' <summary>
        ''' Values of any type other than List ignore the call.
        ''' </summary>
        Public Sub AppendList(ByVal value As String)
            If Type2 = JSONType.List Then
                Dim list = CType(_cachedValue, ArrayList)
                list.Add(value)
            End If
        End Sub

        ''' <summary>
        ''' Resolves a name by key for Arrayj, otherwise by position: "2" on a three-element list
        ''' returns the third element. A non-numeric name that occurs as an element wraps the whole
        ''' list.
        ''' </summary>
        Public Function Item(ByVal name As String) As JSONValue
            If Not IsNothing(_rawValue) Then
                If Type2 = JSONType.Arrayj Then
                    If _rawValue.ContainsKey(name) Then
                        Return JSONObject.CreateJsonValue(_rawValue(name), name, _cachedValue)
                    End If
                Else
                    Dim number As Integer = 0
                    If Integer.TryParse(name, number) Then
                        If CType(_rawValue, ArrayList).Count > number Then
                            Return JSONObject.CreateJsonValue(_rawValue(number), name, _cachedValue)
                        End If
                    ElseIf CType(_rawValue, ArrayList).Contains(name) Then
                        Return JSONObject.CreateJsonValue(_rawValue, name, _cachedValue)
                    End If
                End If
            End If
            ' A miss still returns an object carrying the requested name, so callers can test its
            ' type instead of checking for Nothing.
            Return New JSONValue(JSONType.UndefinedO, Nothing, name, Nothing)
        End Function

        Public Function Data() As JSONData
            ' Pairs the current type with the raw value.
            Return New JSONData(Type2, _rawValue)
        End Function

        Public ReadOnly Property ValueType() As String
            Get
                Return Type2.ToString
            End Get
        End Property

        Public ReadOnly Property Value() As Object
            Get
                Select Case Type2
                    Case JSONType.Arrayj
                        ' For Arrayj the raw value is converted to text and escaped; for Objectv
                        ' it is wrapped again with an empty key.
                        Return JSONObject.EscapeString(CStr(_rawValue))
                    Case JSONType.Objectv
                        Return JSONObject.CreateJsonValue(_rawValue, "", _cachedValue)
                    Case Else
                        Return _rawValue
                End Select
            End Get
        End Property

        ''' <summary>
        ''' Follows the same key or position rules as Item and reports whether Item would find a
        ''' match.
        ''' </summary>
        Public Function ItemExists(ByVal itemame As String) As Boolean
            If Not IsNothing(_rawValue) Then
                If Type2 = JSONType.Arrayj Then
                    If _rawValue.ContainsKey(itemame) Then
                        Return True
                    Else
                        Return False
                    End If
                Else
                    Dim number As Integer = 0
                    If Integer.TryParse(itemame, number) Then
                        If CType(_rawValue, ArrayList).Count > number Then
                            Return True
                        Else
                            Return False
                        End If
                    ElseIf CType(_rawValue, ArrayList).Contains(itemame) Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            End If
            Return False
        End Function

        Public Function StringJSonLine() As String
            Select Case Type2
                Case JSONType.Strings, JSONType.Numbers, JSONType.Booleans, JSONType.Nulls
                    ' A one-entry dictionary without brackets gives "key":value, for example "id":5.
                    Return JSONObject.Serialize(New Dictionary(Of String, Object) From {{_key, _rawValue}})
                Case JSONType.UndefinedO
                    ' Both branches write the key with null, for example "name":null.
                    If CBool(_rawValue) Then
                        Return """" & _key & """:" & "null"
                    Else
                        Return """" & _key & """:" & "null"
                    End If
                Case JSONType.Objectv
                    ' Objectv is serialized in array mode and the remaining types in object mode,
                    ' each after the key in quotes.
                    Return """" & _key & """:" & JSONObject.Serialize(_rawValue, JSONType.array)
                Case Else
                    Return """" & _key & """:" & JSONObject.Serialize(_rawValue, JSONType.anObject)
            End Select
        End Function

        Public Function StringJSonFormat() As String
            ' The one-line text from StringJSonLine is passed to Prettify and returned as a
            ' String.
            Return CStr(JSONObject.Prettify(StringJSonLine()))
        End Function

    End Class

End Class
