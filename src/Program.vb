''' <summary>
''' The program's start. Service.Main sizes and fills its service array from hidden constants, so
''' this Main runs the one service itself.
''' </summary>
Module Program

    Sub Main(ByVal args As String())
        System.ServiceProcess.ServiceBase.Run(New Service(args))
    End Sub

End Module
