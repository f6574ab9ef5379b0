''' <summary>
''' Properties are read-only, so they can be set only inside this class.
''' </summary>
Public Class ResultsProcessAsync
    Public ReadOnly Property ExitCode As Integer
    Public ReadOnly Property StandardError As String
    Public ReadOnly Property StandardOutput As String
    Public ReadOnly Property ParseParams As Object
End Class
