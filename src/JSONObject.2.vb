Imports System.Reflection

Partial Public Class JSONObject : Implements IDisposable

  Private Sub SerializeValue(obj As Object, o As Object)
    Dim json As Object = obj
    ' The name lookup could find another interface called IEnumerable, so the type is also
    ' compared.
    Dim ty = o.GetType.GetInterface("IEnumerable")
    If ty IsNot Nothing AndAlso ty.Equals(GetType(Collections.IEnumerable)) Then
      For Each item As Object In o
        If TypeOf item Is ValueType OrElse TypeOf item Is String Then
          json.Add(item)
        ElseIf TypeOf item Is Collections.IEnumerable Then
          ' Items of a nested collection go into this same JSON list, so that nesting is
          ' flattened.
          SerializeValue(json, item)
        Else
          obj = json.NewObject()
          If obj.CopyObject Then SerializeValue(obj, item)
          json.Add(obj.Value)
        End If
      Next item
    Else
      ' Only public fields are written; properties are skipped.
      For Each fld As FieldInfo In o.GetType.GetFields
        If TypeOf fld.GetValue(o) Is ValueType OrElse TypeOf fld.GetValue(o) Is String Then
          json.AddItem(fld.Name, fld.GetValue(o))
        Else
          obj = json.NewObject(fld.Name)
          If obj.CopyObject Then SerializeValue(obj, fld.GetValue(o))
          json.AddObject(fld.Name, obj.Value)
        End If
      Next fld

    End If

  End Sub

End Class
