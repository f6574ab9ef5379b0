' Builds a dictionary tree from an arbitrary object and turns it into a single JSON text line.
' ParseObject replaces _values and then takes one of two paths. It either walks the object as a
' sequence of items, reading each item's key and value through late-bound property access, or it
' reflects over the object's public fields. Scalars are stored directly, while nulls and one
' matched type name become a fixed constant string. Nested values get an empty ArrayList or
' Dictionary that SerializeValue fills. isValueCollection and isValueList tell those two container
' kinds apart, and StringJSonLine serializes _values, so ParseObject must run first.
Partial Public Class JSONObject

    Public Sub ParseObject(ByVal obj As Object)
        ' Any earlier contents are discarded, so each call starts from an empty tree.
        _values = New Dictionary(Of String, Object)
        With _values
            ' Only the leading characters of the runtime type name are compared, with their count
            ' read from a constant. Left returns the whole name when it is shorter, so a short
            ' name fails to match and falls to the field branch.
            If (Left(obj.GetType().Name, Singletons.IntConstants.ReadInt32(5808)) = Singletons.StringConstants.GetString(14391)) Then
                ' Each element must expose the two properties read by name below, one giving the
                ' key and one the value. A repeated key makes Dictionary.Add throw.
                For Each ows As Object In obj
                    If (IsNothing(CallByName(ows, Singletons.StringConstants.GetString(14362), CallType.Get))) Then
                        .Add(CallByName(ows, Singletons.StringConstants.GetString(14355), CallType.Get), Singletons.StringConstants.GetString(14382))
                    Else
                        ' Unlike the field branch, only a prefix of the value's type name is
                        ' matched here.
                        Select Case Left(CallByName(ows, Singletons.StringConstants.GetString(14362), CallType.Get).GetType().Name, Singletons.IntConstants.ReadInt32(5828))
                            Case Singletons.StringConstants.GetString(14251), Singletons.StringConstants.GetString(14266), Singletons.StringConstants.GetString(14275), Singletons.StringConstants.GetString(14288), Singletons.StringConstants.GetString(14301)
                                .Add(CallByName(ows, Singletons.StringConstants.GetString(14355), CallType.Get), CallByName(ows, Singletons.StringConstants.GetString(14362), CallType.Get))
                            Case Singletons.StringConstants.GetString(14316)
                                ' Values of this type are converted with CBool before they are
                                ' stored.
                                .Add(CallByName(ows, Singletons.StringConstants.GetString(14355), CallType.Get), CBool(CallByName(ows, Singletons.StringConstants.GetString(14362), CallType.Get)))
                            Case Singletons.StringConstants.GetString(14331)
                                .Add(CallByName(ows, Singletons.StringConstants.GetString(14355), CallType.Get), Singletons.StringConstants.GetString(14382))
                            Case Else
                                .Add(CallByName(ows, Singletons.StringConstants.GetString(14355), CallType.Get), If(TypeOf CallByName(ows, Singletons.StringConstants.GetString(14362), CallType.Get) Is IEnumerable, CObj(New ArrayList), New Dictionary(Of String, Object)))
                                ' The empty list (for a collection) or dictionary is stored
                                ' first and then fetched back by key, so SerializeValue gets
                                ' the same instance that sits in the tree.
                                SerializeValue(.Item(CallByName(ows, Singletons.StringConstants.GetString(14355), CallType.Get)), CallByName(ows, Singletons.StringConstants.GetString(14362), CallType.Get))
                        End Select
                    End If
                Next
            Else
                ' Only public fields returned by GetFields are read, not properties. Each field's
                ' value is looked up again by name every time it is used.
                For Each fields As Object In obj.GetType().GetFields()
                    If (IsNothing(obj.GetType().GetField(fields.Name).GetValue(obj))) Then
                        .Add(fields.Name, Singletons.StringConstants.GetString(14382))
                    Else
                        Select Case obj.GetType().GetField(fields.Name).GetValue(obj).GetType().Name
                            Case Singletons.StringConstants.GetString(14251), Singletons.StringConstants.GetString(14266), Singletons.StringConstants.GetString(14275), Singletons.StringConstants.GetString(14288), Singletons.StringConstants.GetString(14301)
                                .Add(fields.Name, obj.GetType().GetField(fields.Name).GetValue(obj))
                            Case Singletons.StringConstants.GetString(14316)
                                .Add(fields.Name, CBool(obj.GetType().GetField(fields.Name).GetValue(obj)))
                            Case Singletons.StringConstants.GetString(14331)
                                .Add(fields.Name, Singletons.StringConstants.GetString(14382))
                            Case Else
                                .Add(fields.Name, If(TypeOf obj.GetType().GetField(fields.Name).GetValue(obj) Is IEnumerable, CObj(New ArrayList), New Dictionary(Of String, Object)))
                                SerializeValue(.Item(fields.Name), obj.GetType().GetField(fields.Name).GetValue(obj))
                        End Select
                    End If
                Next
            End If
        End With
    End Sub

    ''' <summary>
    ''' True for Dictionary(Of String, Object) or a type derived from it. Nothing gives False.
    ''' </summary>
    Public Function isValueCollection(ByVal obj As Object) As Boolean
        If (TypeOf obj Is System.Collections.Generic.Dictionary(Of System.String, System.Object)) Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' True for an ArrayList or a derived type. Nothing gives False.
    ''' </summary>
    Public Function isValueList(ByVal obj As Object) As Boolean
        If (TypeOf obj Is System.Collections.ArrayList) Then
            Return True
        End If

        Return False
    End Function

    Public Function StringJSonLine() As String
        ' The serialized object body is wrapped between two constant strings.
        Return Singletons.StringConstants.GetString(12092) & Serialize(_values, JSONType.AS_OBJECT) & Singletons.StringConstants.GetString(7384)
    End Function
End Class
