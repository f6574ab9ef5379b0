' Produces an uppercase machine identifier with an optional suffix appended. It prefers a value
' stored in the local-machine registry and falls back to a network adapter's hardware address. Any
' exception is swallowed, so the result keeps whatever was found before the failure.
Imports System.Management
Imports System.Net.NetworkInformation
Imports System.Runtime.InteropServices
Imports Microsoft.Win32


Partial Public Class SystemOS

    Partial Class Machine
        Public Shared Function UID(Optional ByVal endcode As String = "") As String
            Dim MachineUID As [String] = [String].Empty
            Try
                Dim Reg As RegistryKey = Registry.LocalMachine.OpenSubKey("SYSTEM\CurrentControlSet\Control\WindowsMedia\WMSDK\DRM")
                If Reg IsNot Nothing Then
                    Dim value As Object = Reg.GetValue("UniqueID", Nothing)
                    MachineUID = CStr(value)
                End If
                ' Runs when the registry key or value is absent or empty. It takes the physical
                ' address of the first adapter that is up and not loopback. If no adapter
                ' qualifies, FirstOrDefault yields Nothing.
                If String.IsNullOrEmpty(MachineUID) Then
                    Dim adapters As System.Net.NetworkInformation.NetworkInterface() = System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
                    MachineUID = adapters.
                                 Where(Function(nic) nic.OperationalStatus = OperationalStatus.Up AndAlso nic.NetworkInterfaceType <> NetworkInterfaceType.Loopback).
                                 Select(Function(nic) nic.GetPhysicalAddress().ToString()).
                                 FirstOrDefault()
                End If
            Catch ex As Exception
            End Try
            ' The caller's endcode is appended before uppercasing, so the suffix is uppercased
            ' too.
            Return (Replace(Replace(Replace(MachineUID, "", ""), "", ""), "", "") & endcode).ToUpper()
        End Function
    End Class

End Class
