' Turns nested dictionaries, ArrayLists and simple values into JSON text, and sorts values into
' JSONType kinds. Serialize walks a collection and writes key/value pairs for objects or bare
' values for arrays. It calls itself for nested Dictionary(Of String, Object), ArrayList or
' List(Of String) values and wraps each level in braces or brackets. String values pass through
' EscapeJsonString. CreateJsonValue picks a JSONType for a value and passes it on to a
' CreateJSONValue overload.
Option Compare Text

Partial Public Class JSONObject
    Implements IDisposable



    ''' <summary>
    ''' The backslash is doubled first so the backslashes added by later replacements are not
    ''' doubled again. vbCrLf is handled before vbCr and vbLf, so "a" &amp; vbCrLf &amp; "b" becomes
    ''' a\rb.
    ''' </summary>
    Private Shared Function EscapeJsonString(e As String) As Object
        e = Replace(e, "\", "\\")
        e = Replace(e, """", "\""")
        e = Replace(e, vbBack, "\b")
        e = Replace(e, Chr(8), "\b")
        e = Replace(e, vbFormFeed, "\f")
        e = Replace(e, vbCrLf, "\r")
        e = Replace(e, vbCr, "\r")
        e = Replace(e, vbLf, "\n")
        e = Replace(e, Chr(10), "\n")
        e = Replace(e, Chr(13), "\r")
        e = Replace(e, vbTab, "\t")
        e = Replace(e, Chr(9), "\t")
        EscapeJsonString = e
    End Function
#Region "Binder"

    ''' <summary>
    ''' Types are matched exactly, so a subclass of Dictionary or ArrayList falls through to string.
    ''' Any value whose text is "null" in any case becomes undefined.
    ''' </summary>
    Private Shared Function CreateJsonValue(e As Object, f As String, ByRef Lines As Object) As JSONValue

        If (IsNothing(e) OrElse IsDBNull(e)) Then

            Return CreateJSONValue(JSONType.undefined, Nothing, f, Lines)

        ElseIf (GetType(Dictionary(Of String, Object)) Is e.GetType) Then

            Return CreateJSONValue(JSONType.anObject, e, f, Lines)

        ElseIf (GetType(ArrayList) Is e.GetType) Then

            Return CreateJSONValue(JSONType.array, e, f, Lines)

        ElseIf (TypeName(e) = "Integer") OrElse (TypeName(e) = "Long") Then

            Return CreateJSONValue(JSONType.number, e, f, Lines)

        ElseIf (TypeName(e) = "Double") OrElse (TypeName(e) = "Decimal") Then

            Return CreateJSONValue(JSONType.number, e, f, Lines)

        ElseIf (TypeName(e) = "Boolean") Then

            Return CreateJSONValue(JSONType.boolean, e, f, Lines)

        ElseIf (e.ToString.ToLower = "null") Then

            Return CreateJSONValue(JSONType.undefined, Nothing, f, Lines)

        End If

        Return CreateJSONValue(JSONType.string, e, f, Lines)

    End Function

    ''' <summary>
    ''' For an array, each item is the value itself. For any other t, each item is read late-bound
    ''' through Key and Value, as with a KeyValuePair. For example, {"a":1,"b":True} with anObject
    ''' gives {"a":1,"b":true}.
    ''' </summary>
    Private Shared Function Serialize(e As Object, Optional t As JSONType = JSONType.undefined) As String
        Serialize = String.Empty

        For Each item1 As Object In e

            Dim key As String = Nothing
            Dim value As Object = Nothing

            ' Output is still empty before the first item, so no leading comma is written.
            If Not String.IsNullOrEmpty(Serialize) Then

                Serialize = Serialize & ","

            End If

            If (t = JSONType.array) Then


                key = Nothing
                value = item1


            Else

                key = CStr(item1.key)
                value = item1.Value

            End If

            ' check to see if this entry in the table has a key
            If Not IsNothing(key) Then

                Serialize = Serialize & """" & key & """:"

            End If

            'item 2 on the array
            If (IsNothing(value)) Then

                Serialize = Serialize & "null"


            ElseIf (GetType(Dictionary(Of String, Object)) Is value.GetType) Then


                Serialize = Serialize & Serialize(value, JSONType.anObject)


            ElseIf (GetType(ArrayList) Is value.GetType) OrElse (GetType(List(Of String)) Is value.GetType) Then

                Serialize = Serialize & Serialize(value, JSONType.array)


            ElseIf (TypeName(value) = "Integer") OrElse (TypeName(value) = "Long") Then

                Serialize = Serialize & value


            ElseIf (TypeName(value) = "Double") OrElse (TypeName(value) = "Decimal") Then

                ' ToString follows the current culture, so 1,5 is rewritten as 1.5.
                Serialize = Serialize & value.ToString.Replace(",", ".")


            ElseIf (TypeName(value) = "Boolean") Then

                If value Then

                    Serialize = Serialize & "true"

                Else

                    Serialize = Serialize & "false"

                End If


            Else

                ' Option Compare Text makes this match case-insensitive, so "NULL" or a quoted
                ' "null" is written as JSON null.
                If CStr(value).Replace("""", "") = "null" Then

                    Serialize = Serialize & "null"

                Else

                    Serialize = Serialize & ("""" & EscapeJsonString(value.ToString) & """")

                End If


            End If

        Next

        'add the opening and closing curls based on if object or array
        If (t = JSONType.anObject) Then

            ' With the default undefined type, the items are returned joined by commas with no
            ' wrapper.
            Serialize = "{" & Serialize & "}"

        ElseIf (t = JSONType.array) Then

            Serialize = "[" & Serialize & "]"

        End If

    End Function

#End Region 'Binder


End Class
