Partial Public Class SystemOS
    Partial Public Class MemoryProcess
        ''' <summary>
        ''' Thread access rights of winnt.h that OpenThread takes.
        ''' </summary>
        <Flags()>
        Public Enum ThreadAccess As Integer
            TERMINATE = &H1
            SUSPEND_RESUME = &H2
            GET_CONTEXT = &H8
            SET_CONTEXT = &H10
            SET_INFORMATION = &H20
            QUERY_INFORMATION = &H40
            SET_THREAD_TOKEN = &H80
            IMPERSONATE = &H100
            DIRECT_IMPERSONATION = &H200
        End Enum
    End Class
End Class
