' Wraps one JSON value as a JSONValue that keeps its type, its raw value, its key, and a cached
' value resolved from a parent container when it is built. Members on the stored objects are bound
' at run time, so the same calls work on an ArrayList for lists and on a Dictionary(Of String,
' Object) for objects. Enumeration and Count branch on the type. AddCollection and AddList write
' new empty containers into the cached value.
Partial Public Class JSONObject
    Implements IDisposable
    Partial Public Class JSONValue
        Implements IEnumerable

        ''' <summary>
        ''' Resolves _cachedValue once: an unnamed value or a list keeps the raw value; otherwise
        ''' the name is looked up in propertiesObj, and the raw value is the fallback when no entry
        ''' matches.
        ''' </summary>
        Sub New([type] As JSONType, ByRef value As Object, name As String, ByRef propertiesObj As Object)
            Type2 = [type]
            _rawValue = value
            _key = name
            If String.IsNullOrEmpty(name) OrElse Type2 = JSONType.List Then
                _cachedValue = _rawValue
                Exit Sub
            End If
            If Type2 = JSONType.Dictionary Then
                If propertiesObj.ContainsKey(name) Then
                    _cachedValue = propertiesObj(name)
                Else
                    _cachedValue = _rawValue
                End If
            Else
                ' Other types try the name as a key first; if that throws, a numeric name such as
                ' "2" reads position 2, and a name found as an element is read back at its IndexOf
                ' position.
                Try
                    _cachedValue = propertiesObj(name)
                Catch ex As Exception
                    If Integer.TryParse(name, 0) Then
                        _cachedValue = propertiesObj(CInt(name))
                    Else
                        If propertiesObj.Contains(name) Then
                            _cachedValue = propertiesObj(CType(propertiesObj, ArrayList).IndexOf(name))
                        Else
                            _cachedValue = _rawValue
                        End If
                    End If
                End Try
            End If
        End Sub
        Public ReadOnly Property Name As String
            Get
                Return _key
            End Get
        End Property
        ''' <summary>
        ''' Only lists and dictionaries can be enumerated; any other type throws a plain Exception.
        ''' </summary>
        Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
            If Type2 = JSONType.List Then
                Return New ArrayEnumerator(CType(_rawValue, ArrayList))
            ElseIf Type2 = JSONType.Dictionary Then
                Return New DictionaryEnumerator(CType(_rawValue, Dictionary(Of String, Object)))
            Else
                Throw New Exception()
            End If
        End Function
        ''' <summary>
        ''' Gives the element or entry count for containers; a null counts as 0 and any other scalar
        ''' as 1, returned as a Double.
        ''' </summary>
        Public ReadOnly Property Count As Double
            Get
                If Type2 = JSONType.List Then
                    Return _rawValue.Count()
                ElseIf Type2 = JSONType.Dictionary Then
                    Return _rawValue.Count()
                ElseIf Type2 = JSONType.Null Then
                    Return 0
                Else
                    Return 1
                End If
            End Get
        End Property
        ''' <summary>
        ''' On a dictionary, an existing entry under name is replaced rather than added, so a second
        ''' call leaves a single empty dictionary there.
        ''' </summary>
        Public Sub AddCollection(name As String)
            If Type2 = JSONType.Dictionary Then
                If _cachedValue.ContainsKey(name) Then
                    _cachedValue(name) = New Dictionary(Of String, Object)()
                Else
                    _cachedValue.Add(name, New Dictionary(Of String, Object)())
                End If
            Else
                If _cachedValue.Contains(name) Then
                    _cachedValue(name) = New Dictionary(Of String, Object)()
                Else
                    ' The new dictionary is appended at the end; name itself is not stored in the
                    ' list.
                    CType(_cachedValue, ArrayList).Add(New Dictionary(Of String, Object)())
                End If
            End If
        End Sub
        Public Sub AddList(name As String)
            ' Members resolve at run time; on a list, as in AddCollection, the new list is only
            ' appended, and on a dictionary the result of ContainsKey decides which form of Add
            ' follows.
            If Type2 <> JSONType.Dictionary Then
                CType(_cachedValue, ArrayList).Add(New ArrayList())
            ElseIf _cachedValue.ContainsKey(name) Then
                ' Assigning through the indexer keeps one entry per key, whereas Dictionary.Add
                ' would throw on a duplicate key.
                _cachedValue(name) = New ArrayList()
            Else
                _cachedValue.Add(name, New ArrayList())
            End If
        End Sub
    End Class
End Class
