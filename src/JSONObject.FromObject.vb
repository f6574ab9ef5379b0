' Converts an object graph into nested ArrayList and Dictionary containers by reflection, filling
' a container the caller supplies. SerializeValue recurses: enumerables append items to a list,
' other objects map public fields by name into a dictionary, and nulls, value types and strings
' are stored unchanged.
Imports System.Reflection

Partial Public Class JSONObject : Implements IDisposable

  Private Sub SerializeValue(obj As Object, o As Object)
    ' The late-bound alias keeps the caller's container, because obj is reassigned for each child.
    Dim json As Object = obj
    Dim ty = o.GetType.GetInterface("IEnumerable")
    If ty IsNot Nothing AndAlso ty.Equals(GetType(Collections.IEnumerable)) Then
      For Each item As Object In o
        ' Strings are tested before IEnumerable so they stay whole rather than splitting into
        ' characters.
        If item Is Nothing OrElse TypeOf item Is ValueType OrElse TypeOf item Is String Then
          json.Add(item)
        ElseIf TypeOf item Is Collections.IEnumerable Then
          ' A nested collection becomes a JSON list of its own inside this one.
          obj = New ArrayList
          SerializeValue(obj, item)
          json.Add(obj)
        Else
          obj = New Dictionary(Of String, Object)
          SerializeValue(obj, item)
          json.Add(obj)
        End If
      Next item
    Else
      For Each fld As FieldInfo In o.GetType.GetFields
        If fld.GetValue(o) Is Nothing OrElse TypeOf fld.GetValue(o) Is ValueType OrElse TypeOf fld.GetValue(o) Is String Then
          json.Add(fld.Name, fld.GetValue(o))
        Else
          ' Collection fields become lists and other reference fields become dictionaries.
          obj = If(TypeOf fld.GetValue(o) Is Collections.IEnumerable, CObj(New ArrayList), New Dictionary(Of String, Object))
          SerializeValue(obj, fld.GetValue(o))
          json.Add(fld.Name, obj)
        End If
      Next fld

    End If

  End Sub

End Class
