' Reports facts about the host machine: whether it runs under a known hypervisor, physical memory
' totals and usage, and CPU speed, model, core count and load. IsVM depends on BIOS, which turns
' registry manufacturer strings into a fixed platform name that IsVM's cases must match exactly.
' Memory figures come from My.Computer.Info, CPU details from processor 0's registry key, and load
' from a performance counter sampled over one or two seconds.
Imports System.Management
Imports System.Net.NetworkInformation
Imports System.Security.Cryptography
Imports System.Threading
Imports Microsoft.Win32

Partial Public Class SystemOS

    Partial Public Class Machine

        ''' <summary>
        ''' Check if Windows is installed on a virtual machine
        ''' </summary>
        ''' <returns></returns>
        Public Shared Function IsVM() As Boolean

            ' BIOS returns either one of the exact names in the cases below or "Null", so a new
            ' platform needs a matching string in both places.
            Dim manufacturer As String = SystemOS.Machine.BIOS() 'Query the manufacturer

            Select Case manufacturer

                Case "VMware, Inc."

                    Return True

                Case "innotek GmbH" 'Oracle VirtualBox

                    Return True

                Case "Xen" 'Citrix XenServer

                    Return True

                Case "Parallels Software International Inc." 'Parallels Desktop

                    Return True

                Case "QEMU" 'KVM

                    Return True

                Case "Microsoft Corporation" 'Hyper-V

                    Return True

                Case "Google"

                    Return True

                ' "Null", meaning no match or a read failure, lands here.
                Case Else

                    Return False 'All other

            End Select

        End Function

        ''' <summary>
        ''' Check the BIOS and system manufacturer. If either contains the name of a
        ''' known virtualization platform, that platform is returned.
        ''' </summary>
        ''' <returns></returns>
        Public Shared Function BIOS() As String

            Try

                ' A missing key skips all checks and the function returns "Null".
                Dim regKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SYSTEM\ControlSet001\Control\SystemInformation")

                If Not IsNothing(regKey) Then

                    ' A missing value defaults to "Null". Both strings are lowercased so the plain
                    ' InStr checks below are case-insensitive; for example, "VMware, Inc." becomes
                    ' "vmware, inc." and contains "vmware".
                    Dim BIOSManufacturer As String = CStr(regKey.GetValue("BIOSManufacturer", "Null")).ToLower
                    Dim SystemManufacturer As String = CStr(regKey.GetValue("SystemManufacturer", "Null")).ToLower

                    ' The checks run in this order and the first match wins. A string containing
                    ' both "xen" and "qemu" therefore reports "Xen". These are substring tests, so
                    ' any manufacturer containing those letters matches.
                    If (InStr(1, BIOSManufacturer, "vmware") > 0 OrElse InStr(1, SystemManufacturer, "vmware") > 0) Then

                        Return "VMware, Inc."

                    ElseIf InStr(1, BIOSManufacturer, "innotek gmbh") > 0 OrElse InStr(1, SystemManufacturer, "innotek gmbh") > 0 Then

                        Return "innotek GmbH"

                    ElseIf InStr(1, BIOSManufacturer, "xen") > 0 OrElse InStr(1, SystemManufacturer, "xen") > 0 Then

                        Return "Xen"

                    ElseIf InStr(1, BIOSManufacturer, "parallels software international inc.") > 0 OrElse InStr(1, BIOSManufacturer, "parallels") > 0 OrElse InStr(1, SystemManufacturer, "parallels software international inc.") > 0 OrElse InStr(1, SystemManufacturer, "parallels") > 0 Then

                        Return "Parallels Software International Inc."

                    ElseIf InStr(1, BIOSManufacturer, "qemu") > 0 OrElse InStr(1, SystemManufacturer, "qemu") > 0 Then

                        Return "QEMU"

                    ElseIf (InStr(1, BIOSManufacturer, "microsoft corporation") > 0 OrElse InStr(1, SystemManufacturer, "microsoft corporation") > 0) Then

                        Return "Microsoft Corporation"

                    ElseIf InStr(1, BIOSManufacturer, "google") > 0 OrElse InStr(1, SystemManufacturer, "google") > 0 Then

                        Return "Google"

                    End If

                End If

                ' Reached when the key opened but neither value named a known platform.
                Return "Null"

            Catch ex As Exception

                ' Registry errors also give "Null", so IsVM returns False instead of throwing.
                Return "Null"

            End Try

        End Function

        ''' <summary>
        ''' Get total physical memory
        ''' </summary>
        ''' <returns></returns>
        Public Shared Function TotalRAM() As Long

            Return CLng(My.Computer.Info.TotalPhysicalMemory)

        End Function

        ''' <summary>
        ''' Get available physical memory (physical free)
        ''' </summary>
        ''' <returns></returns>
        Public Shared Function AvailableRAM() As Long

            Return CLng(My.Computer.Info.AvailablePhysicalMemory)

        End Function

        ''' <summary>
        ''' Get physical memory usage in percent
        ''' </summary>
        ''' <returns></returns>
        Public Shared Function PercentRAM(Optional round As Integer = 2) As Double

            Dim Total As ULong = My.Computer.Info.TotalPhysicalMemory
            Dim Available As ULong = My.Computer.Info.AvailablePhysicalMemory

            ' Rounding is applied to the free percentage before it is subtracted from 100. For
            ' example, with 16 GiB total and 4 GiB available, 4*100/16 = 25, and 100 - 25 = 75.
            ' round is the number of decimal places.
            Return 100 - Math.Round((Available * 100) / Total, round, MidpointRounding.AwayFromZero)

        End Function

        ''' <summary>
        ''' View the maximum clock generation speed of the CPU
        ''' </summary>
        ''' <returns></returns>
        Private Shared Function ReadClockSpeed() As Object

            Dim Frecuencia As RegistryKey = Registry.LocalMachine.OpenSubKey("HARDWARE\DESCRIPTION\System\CentralProcessor\0", False)
            ' Reads the "~MHz" value of the first processor; a missing value gives 0.
            Dim Mhz As Integer = CInt(Frecuencia.GetValue("~MHz", 0))

            Frecuencia.Close()
            Frecuencia.Dispose()

            Return Mhz

        End Function

        'Show recognized CPU clock
        Public Shared Function ClockCPU() As String

            Dim mhzpro As Integer = CInt(ReadClockSpeed())

            ' Speeds under 1000 MHz are shown as whole MHz. Otherwise they are shown in GHz with
            ' two decimals; for example, 3600 becomes 3.6 and is formatted as "3.60GHz", with the
            ' separator taken from the current culture.
            If mhzpro < 1000 Then

                Return mhzpro.ToString & "MHz"

            Else

                Return FormatNumber(Math.Round(mhzpro / 1000, 2, MidpointRounding.AwayFromZero), 2) & "GHz"

            End If

        End Function

        ''' <summary>
        ''' Get the CPU model
        ''' </summary>
        ''' <returns></returns>
        Public Shared Function NameCPU() As String

            Dim key As RegistryKey = Registry.LocalMachine.OpenSubKey("HARDWARE\DESCRIPTION\System\CentralProcessor\0", False)
            ' A missing name yields "Unknow"; Trim removes the padding the stored string may
            ' carry.
            Dim Cpu As String = key.GetValue("ProcessorNameString", "Unknow").ToString
            key.Close()
            key.Dispose()
            Return Cpu.Trim

        End Function

        ''' <summary>
        ''' Number of available cores
        ''' </summary>
        ''' <returns></returns>
        Public Shared Function Cores() As Integer

            ' This counts logical processors visible to the process, not physical cores.
            Return Environment.ProcessorCount

        End Function

        ''' <summary>
        ''' CPU consumption in percent
        ''' </summary>
        ''' <returns></returns>
        Public Shared Function AvailableCPU() As Single

            Dim counter As New PerformanceCounter("Processor", "% Processor Time", "_Total")
            Dim value As Single = 0

            ' A new counter's first NextValue has no earlier sample to compare with, so it returns
            ' 0. The one-second sleep supplies the interval for the second read.
            value = counter.NextValue
            Thread.Sleep(1000)
            value = counter.NextValue

            ' A zero reading is sampled once more, so the call blocks for one to two seconds. The
            ' value is percent busy, not percent available.
            If value = 0 Then

                Thread.Sleep(1000)
                value = counter.NextValue

            End If

            Return value

        End Function

    End Class

End Class
