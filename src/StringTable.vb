''' <summary>
''' Stand-in for the program's hidden string table, which these sources do not hold.
''' Every entry reads as an empty string; nothing here decodes or guesses a hidden text.
''' </summary>
Public Class StringTable

    Public Shared Function GetString(ByVal index As Integer) As String
        Return String.Empty
    End Function

End Class

Namespace A
    ''' <summary>
    ''' The same stand-in for the hidden string table, reached as A.StringConstants.
    ''' </summary>
    Public Class StringConstants
        Inherits StringTable
    End Class
End Namespace

Namespace Global.Singletons
    ''' <summary>
    ''' The same stand-in for the hidden string table, reached as Singletons.StringConstants.
    ''' </summary>
    Public Class StringConstants
        Inherits ElriZo.StringTable
    End Class
End Namespace
