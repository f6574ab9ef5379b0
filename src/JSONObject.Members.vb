Imports System.IO
Imports System.Runtime.CompilerServices

Partial Public Class JSONObject
    Implements IDisposable

    ''' <summary>
    ''' Reads the JSON text into this object, replacing what it held.
    ''' </summary>
    Public Sub Parse(ByVal json As String)
        LoadJson(json)
    End Sub

    ''' <summary>
    ''' Reads a JSON file into a new object.
    ''' </summary>
    Public Shared Function Load(ByVal path As String) As JSONObject
        Return New JSONObject(File.ReadAllText(path))
    End Function

    ''' <summary>
    ''' Drops the loaded values.
    ''' </summary>
    Public Sub Unload()
        Dispose()
    End Sub

    Public Function ContainsKey(ByVal name As String) As Boolean
        Return ItemExists(name)
    End Function

    Public Sub SetValue(ByVal name As String, ByVal value As Object)
        Me(name) = value
    End Sub

    ''' <summary>
    ''' Reads the JSON text and adds its entries to this object; a name already present takes
    ''' the new value.
    ''' </summary>
    Public Sub Append(ByVal json As String)
        For Each entry In New JSONObject(json)._values
            _values(entry.Key) = entry.Value
        Next
    End Sub

    ''' <summary>
    ''' The JSON text, as StringJSonLine gives it.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return StringJSonLine()
    End Function

    Private Shared Function CreateJsonValue(t As JSONType, e As Object, f As String, ByRef Lines As Object) As JSONValue
        Return New JSONValue(t, e, f, Lines)
    End Function

    Partial Public Class JSONValue
        Implements IEnumerable

        ''' <summary>
        ''' An unnamed value whose kind is taken from the value itself, as CreateJsonValue does.
        ''' </summary>
        Sub New(ByVal value As Object)
            Me.New(JSONObject.CreateJsonValue(value, Nothing, Nothing).Type2, value, Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' The entries of an object node.
        ''' </summary>
        Private Property _obj As Dictionary(Of String, Object)
            Get
                Return TryCast(_cachedValue, Dictionary(Of String, Object))
            End Get
            Set(value As Dictionary(Of String, Object))
                _cachedValue = value
            End Set
        End Property

        ''' <summary>
        ''' The items of an array node.
        ''' </summary>
        Private ReadOnly Property _array As ArrayList
            Get
                Return TryCast(_cachedValue, ArrayList)
            End Get
        End Property

        ''' <summary>
        ''' True for values looked up by key (dictionaries).
        ''' </summary>
        Private Shared Function isLookup(ByVal value As Object) As Boolean
            Return TypeOf value Is IDictionary
        End Function
    End Class

End Class

''' <summary>
''' The calls JSONValue makes on its entries and items.
''' </summary>
Friend Module JSONValueExtensions

    <Extension()>
    Friend Function HasKey(ByVal entries As Dictionary(Of String, Object), ByVal name As String) As Boolean
        Return entries.ContainsKey(name)
    End Function

    ''' <summary>
    ''' Copies the object's entries into these entries, replacing any with the same name.
    ''' </summary>
    <Extension()>
    Friend Function Merge(ByVal entries As Dictionary(Of String, Object), ByVal obj As JSONObject) As Dictionary(Of String, Object)
        For Each entry In CType(obj.Items(), Dictionary(Of String, Object))
            entries(entry.Key) = entry.Value
        Next
        Return entries
    End Function

    <Extension()>
    Friend Sub Push(ByVal items As ArrayList, ByVal value As Object)
        items.Add(value)
    End Sub

End Module
