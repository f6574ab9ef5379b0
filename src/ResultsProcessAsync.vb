''' <summary>
''' Read-only result record: the constructor stores an exit code, output, error text and an untyped
''' extra value exposed as FileName.
''' </summary>
Public Class ResultsProcessAsync
    Public ReadOnly Property StatusCode As Integer
    Public ReadOnly Property ErrorMessage As String
    Public ReadOnly Property Response As String
    Public ReadOnly Property FileName As Object

    Public Sub New(exitCode As Integer, output As String, errorText As String, addParam As Object)
        StatusCode = exitCode
        Response = output
        ErrorMessage = errorText
        FileName = addParam
    End Sub
End Class
