Partial Public Class SystemOS

#Region "Execute exe wait exit"
    Public Shared Function CallExeAndWaitExit(pathExe As String,
                                <System.Runtime.InteropServices.Optional> Optional arguments As String = "",
                                <System.Runtime.InteropServices.Optional> Optional WaitForExit As String = "") As String
        Try

            Using pExe = New Process
                'con esta propiedad está esperando
                pExe.StartInfo.UseShellExecute = False
                pExe.StartInfo.RedirectStandardError = True
                pExe.StartInfo.RedirectStandardOutput = True
                pExe.StartInfo.CreateNoWindow = True
                pExe.StartInfo.FileName = pathExe
                pExe.StartInfo.Arguments = arguments
                pExe.Start()
                ' Both streams are read while the program runs, so a full pipe cannot stop it.
                Dim errorText = pExe.StandardError.ReadToEndAsync()
                Dim outputText = pExe.StandardOutput.ReadToEndAsync()

                ' An empty string equals Nothing here, so the default waits with no limit;
                ' otherwise the text is converted to milliseconds, and a non-numeric value throws
                ' into the Catch below. A program still running at the limit is ended, so its
                ' streams close and the text written so far comes back.
                If WaitForExit = Nothing Then
                    pExe.WaitForExit()
                ElseIf Not pExe.WaitForExit(WaitForExit) Then
                    pExe.Kill()
                End If

                ' Error text comes first, then standard output, joined and trimmed.
                Return Trim(errorText.Result & outputText.Result)
            End Using
        Catch ex As Exception
            ' Failures come back as text in the return value instead of an exception.
            Return "Se ha producido un error al ejecutar el ejecutable """ & pathExe & """ con los argumentos """ & arguments & """ Error: " & ex.Message
        End Try
    End Function


    ''' <summary>
    ''' There is no Try here, so start errors reach the caller; disposing releases only the handle,
    ''' not the started program.
    ''' </summary>
    Public Shared Sub CallExeAndFastExit(pathExe As String, <System.Runtime.InteropServices.Optional> Optional arguments As String = "")
        Using pExe = New Process
            pExe.StartInfo.CreateNoWindow = True
            pExe.StartInfo.FileName = pathExe
            pExe.StartInfo.Arguments = arguments
            pExe.Start()
        End Using
    End Sub
#End Region

    Partial Public Class Windows
        Private Shared _desktopVersionCache As Integer
        Private Shared _serverVersionCache As Integer
        Private Shared _productCache As Integer
        Private Shared _versionTypeCache As Integer
        ''' <summary>
        ''' Shared initializers run once, in declaration order, when Windows is first used.
        ''' </summary>
        Public Shared DesktopVersion As SystemOS.Windows.TypeWindowsDesktopVersion = GetDesktopVersion()
        Public Shared ServerVersion As SystemOS.Windows.TypeWindowsServerVersion = GetServerVersion()
        Public Shared WindowsProduct As String = GetRegistryDefaultString()
        Public Shared VersionType As SystemOS.Windows.TypeWindowsVersion = GetWindowsVersion()
    End Class

End Class
