''' <summary>
''' Stand-in for the program's hidden constant table, which these sources do not hold.
''' Every entry reads as 0; nothing here decodes or guesses a hidden number.
''' </summary>
Public Class ResourceBlob

    Public Shared Function ReadInt32(ByVal offset As Integer) As Integer
        Return 0
    End Function

    Public Shared Function ReadDouble(ByVal offset As Integer) As Double
        Return 0
    End Function

End Class

Namespace A
    ''' <summary>
    ''' The same stand-in for the hidden constant table, reached as A.IntConstants.
    ''' </summary>
    Public Class IntConstants
        Inherits ResourceBlob
    End Class
End Namespace

Namespace Global.Singletons
    ''' <summary>
    ''' The same stand-in for the hidden constant table, reached as Singletons.IntConstants.
    ''' </summary>
    Public Class IntConstants
        Inherits ElriZo.ResourceBlob
    End Class
End Namespace
