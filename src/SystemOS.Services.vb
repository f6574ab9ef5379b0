' Wraps Windows service management around ServiceController, the services registry keys and the sc
' command-line tool. Every public member first resolves the name through GetServiceController,
' where Nothing means no such service exists. Status-changing methods wait on the controller
' within a timeout. Deletion, start-type changes and creation are run through sc, with names
' quoted by QuoteArg. Most methods turn exceptions into False or an empty result instead of
' throwing.
Imports System.ServiceProcess
Imports Microsoft.Win32
Imports System.Management
Imports System.Net.NetworkInformation
Imports System.Security.Cryptography
Imports System.IO
Imports System.Runtime.InteropServices

Partial Public Class SystemOS
    Partial Class Services
        ''' <summary>
        ''' Returns the service's directory with a trailing backslash, or the full executable path
        ''' when withExe is True. It returns String.Empty when the service key is missing or any
        ''' step throws.
        ''' </summary>
        Public Shared Function GetPath(ByVal servicename As String, Optional ByVal withExe As Boolean = False) As String
            Try
                Dim Path As String = String.Empty
                ' The key is only read, so no administrative rights are needed.
                Dim k As Microsoft.Win32.RegistryKey = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Services\" & servicename, False)
                If k IsNot Nothing Then
                    Dim value As Object = k.GetValue("ImagePath")
                    ' If ImagePath is absent, Path becomes Nothing. GetDirectoryName then keeps it
                    ' Nothing, and the trailing-backslash step is skipped.
                    Path = value
                    If Not String.IsNullOrEmpty(Path) AndAlso Path.Contains("\??\") Then
                        ' Drops the "\??\" prefix some driver and service image paths carry, so
                        ' the remainder is a plain file path.
                        Path = Path.Replace("\??\", "")
                    End If
                    ' This needs at least two quote characters. For example, "C:\Program
                    ' Files\App\svc.exe" -k net splits on quotes with empty entries removed, and
                    ' entry 0 is C:\Program Files\App\svc.exe. An unquoted path keeps any
                    ' arguments that follow it.
                    If Not String.IsNullOrEmpty(Path) AndAlso Path.Contains("""") AndAlso (Path.IndexOf("""") < Path.LastIndexOf("""")) Then
                        Path = Path.Split({""""}, StringSplitOptions.RemoveEmptyEntries)(0)
                    End If
                    If Not withExe Then
                        ' For example, C:\Program Files\App\svc.exe becomes C:\Program Files\App.
                        Path = IO.Path.GetDirectoryName(Path)
                    End If
                    k.Flush()
                    k.Close()
                    If Not String.IsNullOrEmpty(Path) AndAlso Not withExe Then
                        ' C:\Program Files\App becomes C:\Program Files\App\.
                        If Not Path.EndsWith("\") Then
                            Path = Path & "\"
                        End If
                    End If
                End If
                Return Path
            Catch ex As Exception
                Return String.Empty
            End Try

        End Function

        Private Shared Function GetServiceController(ByVal servicename As String) As ServiceController
            Try
                Dim serviceController As New ServiceController(servicename)
                ' Constructing a ServiceController does not check that the service exists. Reading
                ' ServiceName forces the name lookup, which throws for an unknown service, and the
                ' catch turns that into Nothing.
                Dim name As String = serviceController.ServiceName
                Return serviceController
            Catch ex As Exception
                Return Nothing
            End Try

        End Function

        Public Shared Function Exists(ByVal servicename As String) As Boolean
            If GetServiceController(servicename) IsNot Nothing Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Restarts a running or paused service and starts a stopped one. Pending states fall
        ''' through the Select unchanged and still return True. If the stop does not complete within
        ''' Timeout, WaitForStatus throws and the method returns False.
        ''' </summary>
        Public Shared Function Reset(ByVal servicename As String, Optional Timeout As TimeSpan = Nothing) As Boolean
            Try
                ' TimeSpan is a value type, so Nothing here equals TimeSpan.Zero. An explicit zero
                ' timeout is therefore also replaced by 30 seconds.
                If Timeout = Nothing Then
                    Timeout = New TimeSpan(0, 0, 30)
                End If
                Dim serviceController As ServiceController = GetServiceController(servicename)
                If serviceController Is Nothing Then
                    Return False
                Else
                    Select Case serviceController.Status
                        Case ServiceControllerStatus.Running
                            serviceController.[Stop]()
                            ' Start must wait for Stopped, because starting a service that is
                            ' still stopping throws.
                            serviceController.WaitForStatus(ServiceControllerStatus.Stopped, Timeout)
                            serviceController.Start()
                        Case ServiceControllerStatus.Stopped
                            serviceController.Start()
                        Case ServiceControllerStatus.Paused
                            serviceController.[Stop]()
                            serviceController.WaitForStatus(ServiceControllerStatus.Stopped, Timeout)
                            serviceController.Start()
                    End Select
                    serviceController.Close()
                    serviceController.Dispose()
                    serviceController = Nothing
                    Return True
                End If
            Catch ex As Exception
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Stops a running or paused service and waits up to Timeout, 30 seconds by default. It
        ''' also returns True when the service was already stopped or in a pending state.
        ''' </summary>
        Public Shared Function [Stop](ByVal servicename As String, Optional Timeout As TimeSpan = Nothing) As Boolean
            Try
                If Timeout = Nothing Then
                    Timeout = New TimeSpan(0, 0, 30)
                End If
                Dim serviceController As ServiceController = GetServiceController(servicename)
                If serviceController Is Nothing Then
                    Return False
                Else
                    Select Case serviceController.Status
                        Case ServiceControllerStatus.Running
                            serviceController.Stop()
                            serviceController.WaitForStatus(ServiceControllerStatus.Stopped, Timeout)
                        Case ServiceControllerStatus.Paused
                            serviceController.Stop()
                            serviceController.WaitForStatus(ServiceControllerStatus.Stopped, Timeout)
                    End Select
                    serviceController.Close()
                    serviceController.Dispose()
                    serviceController = Nothing
                    Return True
                End If
            Catch ex As Exception
                Return False
            End Try

        End Function

        ''' <summary>
        ''' Treats Running and every pending state as running. A paused service falls to Case Else
        ''' and counts as not running.
        ''' </summary>
        Public Shared Function IsRunning(ByVal servicename As String) As Boolean
            Dim serviceController As ServiceController = GetServiceController(servicename)
            If serviceController Is Nothing Then
                Return False
            Else
                Try
                    Select Case serviceController.Status
                        Case ServiceControllerStatus.Running
                            Return True
                        Case ServiceControllerStatus.StartPending, ServiceControllerStatus.StopPending, ServiceControllerStatus.PausePending
                            Return True
                        Case ServiceControllerStatus.Stopped
                            ' A Stopped service gets one more look after three seconds. This
                            ' catches a service that is about to start.
                            Threading.Thread.Sleep(3000)
                            ' Status is cached by the controller, so Refresh is needed before the
                            ' second read.
                            serviceController.Refresh()
                            If serviceController.Status = ServiceControllerStatus.Running OrElse serviceController.Status = ServiceControllerStatus.StartPending Then
                                Return True
                            Else
                                Return False
                            End If
                        Case Else
                            Return False
                    End Select
                Catch ex As Exception
                    Return False
                End Try
            End If

        End Function

        Public Shared Function Disabled(ByVal servicename As String) As Boolean
            Dim serviceController As ServiceController = GetServiceController(servicename)
            If serviceController Is Nothing Then
                Return False
            Else
                Try
                    ' Uses the controller's resolved ServiceName, so the registry key is found
                    ' even if the caller passed a display name. A Start value of 4 is the disabled
                    ' start type. A missing value converts to 0, giving False.
                    Dim s As String = Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\" & serviceController.ServiceName, "Start", Nothing)
                    If CInt(s) = 4 Then
                        serviceController.Close()
                        Return True
                    Else
                        serviceController.Close()
                        Return False
                    End If
                Catch ex As Exception
                    Return False
                End Try
            End If

        End Function

        ''' <summary>
        ''' Stops a running service, then waits a fixed three seconds instead of waiting on status.
        ''' It then asks sc to delete the service. The sc call is made even when the service was not
        ''' found.
        ''' </summary>
        Public Shared Sub Delete(ByVal servicename As String)
            Dim serviceController As ServiceController = GetServiceController(servicename)
            If serviceController IsNot Nothing AndAlso serviceController.Status = ServiceControllerStatus.Running Then
                serviceController.[Stop]()
                Threading.Thread.Sleep(3000)
                serviceController.Close()
            End If
            CallExeAndWaitExit("sc", " delete " & QuoteArg(servicename), "")

        End Sub

        Public Shared Sub SetAuto(ByVal servicename As String)
            ' sc expects a space between "start=" and its value, which is why the argument reads
            ' "start= auto".
            CallExeAndWaitExit("sc", "config " & QuoteArg(servicename) & " start= auto", "")

        End Sub

        ''' <summary>
        ''' Creates an auto-start service only when no service with this name exists yet.
        ''' DisplayName and Description both default to the service name.
        ''' </summary>
        Public Shared Sub Create(ByVal servicename As String, ByVal PathApp As String, Optional ByVal DisplayName As String = "", Optional ByVal Description As String = "")
            IsValidServiceName(servicename)
            Dim serviceController As ServiceController = GetServiceController(servicename)
            If serviceController Is Nothing Then
                If String.IsNullOrEmpty(DisplayName) Then
                    DisplayName = servicename
                End If
                ' PathApp is inserted as given, so any quoting a path with spaces needs must come
                ' from the caller. For example, ("MySvc", "C:\a.exe") yields: create "MySvc"
                ' start= auto binPath= C:\a.exe DisplayName= "MySvc".
                CallExeAndWaitExit("sc", String.Concat(New String() {"create ", QuoteArg(servicename), " start= auto binPath= ", PathApp, " DisplayName= ", QuoteArg(DisplayName), " "}), "")
                If String.IsNullOrEmpty(Description) Then
                    Description = servicename
                End If
                CallExeAndWaitExit("sc", String.Concat(New String() {"description ", QuoteArg(servicename), " ", QuoteArg(Description), " "}), "")
            End If
            If serviceController IsNot Nothing Then
                serviceController.Close()
            End If

        End Sub

        Private Shared Function QuoteArg(ByVal value As String) As String
            If value Is Nothing Then
                value = String.Empty
            End If
            ' Embedded quotes are removed rather than escaped, so ab"c becomes "abc". A Nothing
            ' value becomes "".
            Return """" & value.Replace("""", "") & """"
        End Function
    End Class
End Class
