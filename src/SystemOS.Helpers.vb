Imports System.Configuration
Imports System.Security.Principal
Imports System.Text

Partial Public Class SystemOS
    Partial Public Class MemoryProcess
        ''' <summary>
        ''' The thread access right of winnt.h that OpenThread takes to suspend and resume a thread.
        ''' </summary>
        <Flags()>
        Public Enum ThreadAccess As Integer
            SUSPEND_RESUME = &H2
        End Enum

        ''' <summary>
        ''' The process this program runs in.
        ''' </summary>
        Public Shared Function GetProcessActive() As Process
            Return Process.GetCurrentProcess()
        End Function

        ''' <summary>
        ''' Reads a named string from the application settings (app.config); empty when absent.
        ''' </summary>
        Public Shared Function GetFactoryString(name As String) As String
            Return If(ConfigurationManager.AppSettings(name), String.Empty)
        End Function
    End Class

    ''' <summary>
    ''' Imported by SystemOS.vb.
    ''' </summary>
    Partial Public Class WMI
    End Class

    Partial Public Class Windows
        ''' <summary>
        ''' First Windows versions that offer TLS 1.3.
        ''' </summary>
        Public NotInheritable Class MinVersionTLS13
            Public Const Server As TypeWindowsServerVersion = TypeWindowsServerVersion.Windows2022
            Public Const Desktop As TypeWindowsDesktopVersion = TypeWindowsDesktopVersion.Windows11
        End Class
    End Class

    Partial Public Class [File]
        Public Const EXE As String = ".exe"
        Public Const DLL As String = ".dll"
        ''' <summary>
        ''' Separator of the parts of a certificate subject ("CN=..., O=...").
        ''' </summary>
        Public Const PONTOVIRGULA As String = ","
        ''' <summary>
        ''' Parts of the subject of Microsoft's signing certificates
        ''' ("CN=..., O=Microsoft Corporation, L=Redmond, S=Washington, C=US").
        ''' </summary>
        Public Const MICROSOFTCORPORATION As String = "O=Microsoft Corporation"
        Public Const MICROSOFTCORPORATION_LASTINDEX As String = "C=US"
    End Class

    Partial Public Class Security
        Public Shared Function GetUsersGroupSID() As String
            Return New SecurityIdentifier(WellKnownSidType.BuiltinUsersSid, Nothing).Value
        End Function
    End Class

    Partial Public Class Services
        ''' <summary>
        ''' Throws when the name cannot be a service name: empty, over 256 characters, or holding
        ''' a slash or backslash.
        ''' </summary>
        Public Shared Sub IsValidServiceName(ByVal servicename As String)
            If String.IsNullOrEmpty(servicename) OrElse servicename.Length > 256 OrElse servicename.IndexOfAny({"/"c, "\"c}) >= 0 Then
                Throw New ArgumentException("Nombre de servicio no válido: " & servicename, "servicename")
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Name (DOMAIN\user) of the account this program runs under.
    ''' </summary>
    Public Shared Function GetCurrentUser() As String
        Return WindowsIdentity.GetCurrent().Name
    End Function

    ''' <summary>
    ''' Runs a program, waits for it to end and returns its standard output read with the given
    ''' encoding. Start errors reach the caller.
    ''' </summary>
    Public Shared Function RunProcess(fileName As String, arguments As String, encoding As Encoding) As String
        Using pExe As New Process
            pExe.StartInfo.UseShellExecute = False
            pExe.StartInfo.RedirectStandardOutput = True
            pExe.StartInfo.StandardOutputEncoding = encoding
            pExe.StartInfo.CreateNoWindow = True
            pExe.StartInfo.FileName = fileName
            pExe.StartInfo.Arguments = arguments
            pExe.Start()
            Dim output As String = pExe.StandardOutput.ReadToEnd()
            pExe.WaitForExit()
            Return output
        End Using
    End Function
End Class
