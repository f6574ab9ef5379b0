' Reformats serialized text, releases the object's stored values, and walks stored collections
' through the non-generic IEnumerator protocol. Prettify rebuilds a string one character at a
' time, adding line breaks and indentation as it goes. The Dispose pair clears the _values
' reference once. Two private enumerators wrap a caller's Dictionary or ArrayList, and each keeps
' its own cursor, so MoveNext must be called before Current. JSONData pairs a JSONType tag with a
' value and uses the tag to decide what a read returns.
Option Explicit On
Imports Singletons

Partial Public Class JSONObject
    Implements IDisposable

#Region "Fields"
#End Region

#Region "JSON formatter"
    ''' <summary>
    ''' Builds the result in buildup. level is the nesting depth, and it is multiplied by a width
    ''' read from ResourceBlob to give the leading spaces. word is recomputed from its own previous
    ''' value whenever one table character is seen. brace records that a line break was just
    ''' written, so the next qualifying character is indented. Every start value, bound, width and
    ''' flag comes from ResourceBlob or StringTable, so changing a layout rule means changing those
    ''' stored entries.
    ''' </summary>
    Private Shared Function Prettify(ByVal s As String) As Object
        Dim level As Integer = ResourceBlob.ReadInt32(6780)
        Dim buildup As String = String.Empty
        Dim word As Boolean = ResourceBlob.ReadInt32(6784) <> 0
        Dim brace As Boolean = ResourceBlob.ReadInt32(6788) <> 0
        ' Swaps one table string for another before scanning. The first Replace at the end swaps
        ' it back, so that text passes through the character tests in its substituted form.
        s = s.Replace(StringTable.GetString(9857), StringTable.GetString(14991))
        ' i is a Double, and every index converts it with CInt. The lookbehind and lookahead
        ' offsets are therefore added in Double before the character is read.
        For i As Double = ResourceBlob.ReadDouble(6796) To s.Length - ResourceBlob.ReadInt32(6792) Step ResourceBlob.ReadDouble(6996)
            If StrComp(s(CInt(i)), StringTable.GetString(10573), If(ResourceBlob.ReadInt32(6804) <> 0, CompareMethod.Text, CompareMethod.Binary)) = 0 Then
                ' Indentation is written here only when both word and brace match, so it follows a
                ' break that an earlier iteration just wrote.
                If (If(word, 1, 0) = ResourceBlob.ReadInt32(6808)) And brace Then
                    buildup = buildup & Space(level * ResourceBlob.ReadInt32(6812))
                    brace = ResourceBlob.ReadInt32(6816) <> 0
                End If
                word = (If(word, 1, 0) = ResourceBlob.ReadInt32(6820))
            End If
            If (If(word, 1, 0) = ResourceBlob.ReadInt32(6824)) And StrComp(s(CInt(i)), StringTable.GetString(14645), If(ResourceBlob.ReadInt32(6828) <> 0, CompareMethod.Text, CompareMethod.Binary)) = ResourceBlob.ReadInt32(6832) Then
                brace = ResourceBlob.ReadInt32(6836) <> 0
            End If
            If (If(word, 1, 0) = ResourceBlob.ReadInt32(6840)) And StrComp(s(CInt(i)), StringTable.GetString(14998), If(ResourceBlob.ReadInt32(6844) <> 0, CompareMethod.Text, CompareMethod.Binary)) = ResourceBlob.ReadInt32(6848) Then
                buildup = buildup & Space(ResourceBlob.ReadInt32(6852))
            End If
            ' Either of these two characters lowers level before the break and spaces are written.
            ' The same character is then copied at the reduced depth.
            If StrComp(s(CInt(i)), StringTable.GetString(7384), If(ResourceBlob.ReadInt32(6856) <> 0, CompareMethod.Text, CompareMethod.Binary)) = 0 OrElse StrComp(s(CInt(i)), StringTable.GetString(14182), If(ResourceBlob.ReadInt32(6860) <> 0, CompareMethod.Text, CompareMethod.Binary)) = 0 Then
                level = level - ResourceBlob.ReadInt32(6864)
                buildup = buildup & StringTable.GetString(8907)
                brace = ResourceBlob.ReadInt32(6868) <> 0
                buildup = buildup & Space(level * ResourceBlob.ReadInt32(6872))
            End If
            If StrComp(s(CInt(i)), StringTable.GetString(12092), If(ResourceBlob.ReadInt32(6876) <> 0, CompareMethod.Text, CompareMethod.Binary)) = 0 Then
                ' The guard on i must hold before the preceding character is read.
                If i - ResourceBlob.ReadDouble(6880) > ResourceBlob.ReadDouble(6888) Then
                    If StrComp(s(CInt(i - ResourceBlob.ReadDouble(6896))), StringTable.GetString(14645), If(ResourceBlob.ReadInt32(6904) <> 0, CompareMethod.Text, CompareMethod.Binary)) = 0 Then
                        buildup = buildup & Space(level * ResourceBlob.ReadInt32(6908))
                    End If
                End If
            End If
            ' Each scanned character is copied exactly once, between the spacing written before it
            ' and the spacing written after it.
            buildup = buildup & s(CInt(i))
            If (If(word, 1, 0) = ResourceBlob.ReadInt32(6912)) And StrComp(s(CInt(i)), StringTable.GetString(14998), If(ResourceBlob.ReadInt32(6916) <> 0, CompareMethod.Text, CompareMethod.Binary)) = ResourceBlob.ReadInt32(6920) Then
                buildup = buildup & Space(ResourceBlob.ReadInt32(6924))
            End If
            If (If(word, 1, 0) = ResourceBlob.ReadInt32(6928)) And StrComp(s(CInt(i)), StringTable.GetString(14645), If(ResourceBlob.ReadInt32(6932) <> 0, CompareMethod.Text, CompareMethod.Binary)) = ResourceBlob.ReadInt32(6936) Then
                buildup = buildup & StringTable.GetString(8907)
                brace = ResourceBlob.ReadInt32(6940) <> 0
            End If
            ' Any character other than these two ends the iteration here. Only these two go on to
            ' add a line break and raise level.
            If StrComp(s(CInt(i)), StringTable.GetString(12092), If(ResourceBlob.ReadInt32(6944) <> 0, CompareMethod.Text, CompareMethod.Binary)) <> 0 Then
                If StrComp(s(CInt(i)), StringTable.GetString(13990), If(ResourceBlob.ReadInt32(6948) <> 0, CompareMethod.Text, CompareMethod.Binary)) <> 0 Then
                    Continue For
                End If
            End If
            buildup = buildup & StringTable.GetString(8907)
            level = level + ResourceBlob.ReadInt32(6952)
            ' The length check keeps the lookahead index inside s before the next character is
            ' compared.
            If i + ResourceBlob.ReadDouble(6956) < s.Length Then
                If (StrComp(s(CInt(i)), StringTable.GetString(13990), If(ResourceBlob.ReadInt32(6964) <> 0, CompareMethod.Text, CompareMethod.Binary)) = ResourceBlob.ReadInt32(6968)) And (StrComp(s(CInt(i + ResourceBlob.ReadDouble(6972))), StringTable.GetString(12092), If(ResourceBlob.ReadInt32(6980) <> 0, CompareMethod.Text, CompareMethod.Binary)) = ResourceBlob.ReadInt32(6984)) Then
                    buildup = buildup & Space(level * ResourceBlob.ReadInt32(6988))
                End If
            End If
            ' Reached only by the two characters that raised level, so brace reflects the break
            ' just written.
            brace = ResourceBlob.ReadInt32(6992) <> 0
        Next
        ' Restores the text swapped out before the loop and applies one more substitution. The
        ' result is a String, even though the declared return type is Object.
        buildup = buildup.Replace(StringTable.GetString(14991), StringTable.GetString(9857)).Replace(StringTable.GetString(15001), StringTable.GetString(15010))
        Return buildup
    End Function
#End Region

#Region "Dispose"
    ''' <summary>
    ''' _disposed makes repeated calls do nothing. Only the managed path, reached through the public
    ''' Dispose, clears _values. A call with disposing False only sets the flag.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Check to see if Dispose has already been called.
        If Not _disposed Then
            ' If disposing equals true, dispose all managed
            ' and unmanaged resources.
            If disposing Then
                ' Dispose managed resources.
                _values = Nothing
            End If

            ' Note that this is not thread safe.
            _disposed = True
        End If
    End Sub ' Dispose

    ' Implement IDisposable.
    ' Do not make this method virtual.
    ' A derived class should not be able to override this method.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code. Put clean-up code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        ' Tells the runtime not to run a finalizer for this instance, since Dispose(True) has
        ' already run.
        GC.SuppressFinalize(Me)
    End Sub 'Dispose
#End Region

#Region "Sub-classes"
    Private Class DictionaryEnumerator
        Implements System.Collections.IEnumerator

        ''' <summary>
        ''' Holds the caller's dictionary by reference, so changes made to it show up during
        ''' enumeration.
        ''' </summary>
        Private _entries As Dictionary(Of String, Object)
        ''' <summary>
        ''' The value -1 puts the cursor before the first entry, so MoveNext must be called before
        ''' Current.
        ''' </summary>
        Private _position As Integer = -1

        Sub New(ByVal values_ As Dictionary(Of String, Object))
            _entries = values_
        End Sub

        Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
            Get
                Try
                    ' ElementAt walks the dictionary from its start on every read, so a full pass
                    ' takes quadratic time. Each read returns a KeyValuePair, not only the value.
                    ' A position before the start or past the end is reported as
                    ' InvalidOperationException.
                    Return _entries.ElementAt(_position)
                Catch ex As ArgumentOutOfRangeException
                    Throw New InvalidOperationException
                End Try
            End Get
        End Property

        Public Sub Reset() Implements System.Collections.IEnumerator.Reset
            _position = -1
            Throw New NotImplementedException
        End Sub

        Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
            _position = _position + 1
            ' The position keeps advancing past the end. With two entries, MoveNext returns True
            ' at 0 and 1 and False at 2, and Current at 2 then throws.
            Return _position < _entries.Count
        End Function
    End Class

    Private Class ArrayEnumerator
        Implements System.Collections.IEnumerator

        ''' <summary>
        ''' Holds the caller's ArrayList by reference, not a copy.
        ''' </summary>
        Private _items As ArrayList
        Private _position As Integer = -1

        Sub New(ByVal values_ As ArrayList)
            _items = values_
        End Sub

        Public ReadOnly Property Current() As Object Implements System.Collections.IEnumerator.Current
            Get
                Try
                    ' The ArrayList indexer throws ArgumentOutOfRangeException for -1 or for any
                    ' position at or beyond Count. That exception becomes
                    ' InvalidOperationException, as in DictionaryEnumerator.
                    Return _items(_position)
                Catch ex As ArgumentOutOfRangeException
                    Throw New InvalidOperationException
                End Try
            End Get
        End Property

        Public Sub Reset() Implements System.Collections.IEnumerator.Reset
            _position = -1
            Throw New NotImplementedException
        End Sub

        Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext
            _position = _position + 1
            ' Works like DictionaryEnumerator.MoveNext: the comparison with Count decides whether
            ' Current is valid.
            Return _position < _items.Count
        End Function
    End Class

    Public Class JSONData
        Private _type As JSONType
        Private _value As Object

        ''' <summary>
        ''' The constructor only reads value and never assigns it, so ByRef does not affect the
        ''' caller's variable.
        ''' </summary>
        Sub New(ByVal type As JSONType, ByRef value As Object)
            _type = type
            _value = value
        End Sub

        Public ReadOnly Property Type() As String
            Get
                ' Returns the enum member's name rather than the tag itself.
                Return _type.ToString
            End Get
        End Property

        Public ReadOnly Property Value() As Object
            Get
                ' The case labels are read from ResourceBlob and compared with the tag's
                ' underlying value. For the first matching tag, the stored value is converted to
                ' text and run through EscapeString. Tags that match neither label return the
                ' stored object unchanged.
                Select Case _type
                    Case ResourceBlob.ReadInt32(20984)
                        Return JSONObject.EscapeString(CStr(_value))
                    Case ResourceBlob.ReadInt32(20988)
                        Throw New NotImplementedException
                    Case Else
                        Return _value
                End Select
            End Get
        End Property
    End Class

    Partial Public Class JSONValue
        Implements IEnumerable
        Private Type2 As JSONType
        Private _rawValue As Object
        Private _key As String
        Private _cachedValue As Object

    End Class


#End Region

End Class
