' Removes entries from a JSON value's cached contents by key or by position, treating the cache as
' a keyed dictionary for objects and as a list for object arrays.
Partial Public Class JSONObject

	Implements IDisposable

	Partial Public Class JSONValue
		Implements IEnumerable



		Public Sub Remove(name As String)

			If Me.Type2 = JSONType.[Object] Then

				If Me._cachedValue.ContainsKey(name) Then

					Me._cachedValue.Remove(name)
				End If

			Else

				' For non-object values the name is matched against stored elements with Contains,
				' not against keys.
				If Me._cachedValue.Contains(name) Then

					Me._cachedValue.Remove(name)
				End If
			End If
		End Sub


		Public Sub Remove(index As Long)

			' An index at or past Count changes nothing.
			If Me._cachedValue.Count > index Then

				If Me.Type2 = JSONType.Object_Array Then
					Dim list = CType(Me._cachedValue, ArrayList)
					list.RemoveAt(CInt(index))

				Else
					Dim dictionary = CType(Me._cachedValue, Dictionary(Of String, Object))
					' The index selects a key by enumeration order, so index 1 removes the second
					' enumerated key.
					Me._cachedValue.Remove(dictionary.ElementAt(CInt(index)).Key)
				End If
			End If
		End Sub
	End Class
End Class
