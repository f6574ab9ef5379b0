' Turns a collection into text, writing each element either as a bare value wrapped in the marker
' string e or as a key/value pair whose quoted key is repeated after the value. Nested
' Dictionary(Of String, Object) values and ArrayLists call back into SerializeValue, so one call
' walks the whole tree. h is the indentation depth: above zero, tabs and carriage returns lay out
' the text and each nesting level adds one tab; at zero everything stays on one line. Items are
' read by late binding (.Key, .Value, .Count), so callers must pass objects that expose those
' members.
Partial Public Class JSONObject
    Implements IDisposable

#Region "Other Methods"

    ''' <summary>
    ''' used to print the object in the string data format
    ''' </summary>
    ''' <returns>returns a string in the JSON format</returns>
    ''' <remarks></remarks>
    Private Shared Function SerializeValue(e As String, f As Object, Optional g As JSONType = JSONType.undefined, Optional h As Integer = 0) As String

        ' intTabs tracks the depth for nested calls and is raised and lowered around each one, so
        ' siblings go back to the starting depth.
        Dim intTabs As Integer = h
        Dim strResultList As String = String.Empty

        ' f must be enumerable, or the cast throws; an empty f returns an empty string.
        For Each value As Object In CType(f, IEnumerable)
            Dim strValue As Object = value
            Dim strKey As String = Nothing
            Dim strResult As Object = Nothing

            If g = JSONType.value Then
                strKey = Nothing
                strResult = strValue
                ' A separator goes only between values, never before the first, since the result
                ' is still blank at that point.
                If Not String.IsNullOrWhiteSpace(strResultList) Then
                    If h > 0 Then strResultList &= Chr(13)
                    If h > 0 Then strResultList &= New String(CChar(vbTab), intTabs)
                End If
                ' Each value is written as "e"value"e"; with e = "n" and value 3 this gives
                ' "n"3"n".
                strResultList = CStr(strResultList & ("""" & e & """") & strResult & """" & e & """")
            Else
                ' Late-bound access, so each item must expose Key and Value, as KeyValuePair
                ' entries from a dictionary do.
                strKey = CStr(strValue.Key)
                strResult = strValue.Value

                If h > 0 Then strResultList &= New String(CChar(vbTab), intTabs)

                If strResult Is Nothing Then
                    strResultList = strResultList & """" & strKey & """:null"
                ElseIf GetType(Dictionary(Of String, Object)) = strResult.GetType() Then
                    If h > 0 Then intTabs += 1
                    strResultList = strResultList & """" & strKey & """:"
                    If h > 0 Then strResultList &= Chr(13)
                    strResultList &= SerializeValue(strKey, strResult, JSONType.undefined, intTabs)
                    If h > 0 Then intTabs -= 1
                    If h > 0 Then strResultList &= New String(CChar(vbTab), intTabs)
                    strResultList = strResultList & """" & strKey & """"
                ElseIf GetType(ArrayList) = strResult.GetType() Then
                    ' In both branches below, the first element's type decides the format for the
                    ' whole list, and an empty list goes down the values path.
                    If h > 0 Then
                        ' With indenting, the depth rises once for the whole list rather than once
                        ' per element.
                        If h > 0 Then intTabs += 1
                        ' The first element's type decides how the whole list is written; an
                        ' empty list is written as values.
                        If strResult.Count > 0 AndAlso GetType(Dictionary(Of String, Object)) = strResult(0).GetType() Then
                            strResultList = strResultList & """" & strKey & """"
                            ' When indenting, each dictionary element is serialized at the next
                            ' depth.
                            For Each item As Object In CType(strResult, IEnumerable)
                                strResultList = strResultList & """" & strKey & """"
                                strResultList &= SerializeValue(strKey, item, JSONType.undefined, intTabs)
                                strResultList = strResultList & """" & strKey & """"
                            Next
                            strResultList = strResultList & """" & strKey & """"
                        Else
                            strResultList &= SerializeValue(strKey, strResult, JSONType.value, intTabs)
                        End If
                        If h > 0 Then intTabs -= 1
                    Else
                        If strResult.Count > 0 AndAlso GetType(Dictionary(Of String, Object)) = strResult(0).GetType() Then
                            strResultList = strResultList & """" & strKey & """"
                            For Each item As Object In CType(strResult, IEnumerable)
                                ' This branch runs only when h is 0, so these depth changes have
                                ' no effect.
                                If h > 0 Then intTabs += 1
                                strResultList = strResultList & """" & strKey & """"
                                strResultList &= SerializeValue(strKey, item, JSONType.undefined, intTabs)
                                strResultList = strResultList & """" & strKey & """"
                                If h > 0 Then intTabs -= 1
                            Next
                            strResultList = strResultList & """" & strKey & """"
                        Else
                            strResultList &= SerializeValue(strKey, strResult, JSONType.value, intTabs)
                        End If
                    End If
                ElseIf String.Compare(strResult.GetType().ToString(), "System.Int32", True) = 0 OrElse String.Compare(strResult.GetType().ToString(), "System.Double", True) = 0 Then
                    strResultList = CStr(strResultList & ("""" & strKey & """:") & strResult & """" & strKey & """")
                ElseIf String.Compare(strResult.GetType().ToString(), "System.String", True) = 0 OrElse String.Compare(strResult.GetType().ToString(), "System.Decimal", True) = 0 Then
                    strResultList = strResultList & """" & strKey & """:""" & Security.SecurityElement.Escape(CStr(strResult)) & """" & strKey & """"
                ElseIf String.Compare(strResult.GetType().ToString(), "System.Boolean", True) = 0 Then
                    If CBool(strResult) Then
                        strResultList = strResultList & """" & strKey & """:true""" & strKey & """"
                    Else
                        strResultList = strResultList & """" & strKey & """:false""" & strKey & """"
                    End If
                Else
                    ' Any other value is converted with CStr; a value that is empty or only spaces
                    ' is written as null.
                    If CStr(strResult).Replace(" ", "") = "" Then
                        strResultList = strResultList & """" & strKey & """:null"
                    Else
                        strResultList = CStr(strResultList & ("""" & strKey & """:") & strResult & """" & strKey & """")
                    End If
                End If

                ' Only a carriage return is added, with no line feed, and only when indenting.
                If h > 0 Then strResultList &= Chr(13)
            End If
        Next

        Return strResultList
    End Function

#End Region

End Class
