' Default write-only indexer on JSONValue that stores an assigned value under a name, choosing
' first by the value's shape and then by Type2, the node's array-or-object kind. Lists are wrapped
' in a new JSONObject and then pushed onto _array, merged into an existing entry or stored under
' the name. Other enumerables that isLookup rejects become JSONValue entries, and scalars are kept
' only as strings, Booleans or chars. Any failure is rethrown as a plain Exception with the
' original message.
Option Compare Text

Imports System.Runtime.CompilerServices

Partial Public Class JSONObject
    Implements IDisposable

    Partial Public Class JSONValue
        Implements IEnumerable

        Default Public WriteOnly Property Add(name As String) As Object
            Set(value As Object)
                Try
                    ' Handle IList(value)
                    If (TypeOf (value) Is IList) Then
                        Select Case Type2
                            Case JSONType.ARRAY_
                                Dim tmp As IList = value
                                If tmp.Count > 0 AndAlso (TypeOf (tmp(0)) Is Hashtable) Then
                                    Dim topush As Hashtable = tmp(0)
                                    If (topush.ContainsKey("Name")) Then
                                        name = DirectCast(topush("Name"), String)
                                    End If
                                End If
                                ' The list becomes a JSONObject, is merged with this node's _obj,
                                ' and the merged result is pushed as a single array element.
                                _array.Push(_obj.Merge(New JSONObject(value)))
                            Case JSONType.OBJECT_
                                ' An existing key is extended rather than overwritten, so
                                ' assigning two lists to the same name combines their contents.
                                If _obj.HasKey(name) Then
                                    Dim tmp As IList = value
                                    If tmp.Count > 0 AndAlso (TypeOf (tmp(0)) Is Hashtable) Then
                                        Dim topush As Hashtable = tmp(0)
                                        ' When the first list item is a Hashtable with a "Name"
                                        ' entry, that entry replaces the name used for the lookup
                                        ' below.
                                        If (topush.ContainsKey("Name")) Then
                                            name = DirectCast(topush("Name"), String)
                                        End If
                                    End If
                                    ' DirectCast throws if the stored entry is not a JSONValue,
                                    ' and the catch below rethrows that as a plain Exception.
                                    Dim toMerge = DirectCast(_obj(name), JSONValue)
                                    ' A key that holds Nothing is replaced by the new object
                                    ' instead of being merged.
                                    If (toMerge IsNot Nothing) Then
                                        toMerge._obj = toMerge._obj.Merge(New JSONObject(value))
                                    Else
                                        _obj.Item(name) = New JSONObject(value)
                                    End If
                                Else
                                    _obj.Item(name) = New JSONObject(value)
                                End If
                            Case Else
                                _obj.Add(name, New JSONObject(value))
                        End Select
                        ' Handle other types
                    ElseIf TypeOf (value) Is IEnumerable AndAlso Not (isLookup(value)) Then

                        Select Case Type2
                            ' Array type
                            Case JSONType.ARRAY_
                                ' Non-list enumerables are wrapped whole in one JSONValue rather
                                ' than expanded element by element.
                                _array.Push(New JSONValue(value))
                            ' Object type
                            Case JSONType.OBJECT_
                                _obj.Add(name, New JSONValue(value))
                        End Select
                        Exit Property
                        ' Handle non-list values
                    Else
                        Select Case Type2
                            ' Array type
                            Case JSONType.ARRAY_
                                ' An array node pushes any scalar, while an object node keeps only
                                ' the three types matched below.
                                _array.Push(New JSONValue(value))

                            ' Object type
                            Case JSONType.OBJECT_

                                Select Case True
                                    ' String
                                    Case TypeOf (value) Is String
                                        ' The string is escaped and wrapped in double quotes here,
                                        ' so the stored JSONValue holds finished JSON text; for
                                        ' example, ab is stored as "ab" with the quotes.
                                        _obj.Add(name, New JSONValue("""" & JSONObject.EscapeString(CStr(value)) & """"))

                                    ' Boolean
                                    Case TypeOf (value) Is Boolean    ' bool gets handled within the JSONValue type
                                        _obj.Add(name, New JSONValue(DirectCast(value, Boolean)))

                                    Case TypeOf (value) Is Char
                                        ' A Char is converted with CStr and stored without the
                                        ' quoting and escaping that strings receive.
                                        _obj.Add(name, New JSONValue(CStr(value)))

                                    Case Else
                                        ' Ignore all other values (this may be a file, image, date or something else)
                                End Select

                            ' Node kinds other than array or object drop scalar values.
                            Case Else
                        End Select
                    End If
                Catch ex As Exception
                    ' Only the message carries over, so callers lose the original exception type
                    ' and stack trace.
                    Throw New Exception(ex.Message)
                End Try
            End Set
        End Property
    End Class

End Class
