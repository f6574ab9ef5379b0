' Gathers static helpers for the host system. It reads SCHANNEL client registry keys to report
' which SSL/TLS versions are enabled, and chooses TLS 1.3 or 1.2 from the Windows version. It also
' converts between DateTime and Unix seconds, produces a lowercase hex MD5 string, and scans the
' Application event log for entries newer than a given day. The methods keep no shared state: each
' call reads its input, the registry or the event log afresh.
Imports ElriZo.SystemOS.WMI
Imports System.Net.NetworkInformation
Imports System.Runtime.CompilerServices
Imports System.Runtime.Remoting.Messaging
Imports System.Security.AccessControl
Imports System.Security.Cryptography
Imports System.Security.Principal
Imports System.ServiceProcess
Imports Microsoft.VisualBasic.Devices
Imports Microsoft.Win32
Partial Public Class SystemOS

#Region "TLS"
    ''' <summary>
    ''' Opens the protocol's Client subkey under SCHANNEL. A missing key or any exception counts as
    ''' disabled.
    ''' </summary>
    Private Shared Function IsProtocolEnabledInRegistry(name As String) As Boolean
        Try
            Dim Reg As RegistryKey = Registry.LocalMachine.CreateSubKey("SYSTEM\CurrentControlSet\Control\SecurityProviders\SCHANNEL\" & name & "\Client", False)
            If IsNothing(Reg) Then Return False

            ' When no Enabled value exists, a second value decides: if it is absent the protocol
            ' is enabled, otherwise it is enabled unless it equals one specific constant.
            If IsNothing(Reg.GetValue("Enabled", Nothing)) Then
                If IsNothing(Reg.GetValue(Singletons.StringConstants.GetString(49948), Nothing)) Then Return True
                If Reg.GetValue(Singletons.StringConstants.GetString(49948), "0") <> Singletons.StringConstants.GetString(2500) Then Return True
                Return False
            End If

            ' Any Enabled value other than "0" is treated as enabled.
            If Reg.GetValue("Enabled", 1) <> "0" Then Return True
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns TLS 1.3 only when the OS version reaches the minimum recorded for its edition, and
    ''' TLS 1.2 otherwise.
    ''' </summary>
    Public Shared Function SecurityProtocol() As Net.SecurityProtocolType
        If isWindowsTLS13() Then Return Net.SecurityProtocolType.Tls13

        Return Net.SecurityProtocolType.Tls12
    End Function
    Public Shared Function isTLSOldEnable() As Boolean
        Return IsProtocolEnabledInRegistry("SSL 2.0")
    End Function
    Public Shared Function isTLS10Enable() As Boolean
        Return IsProtocolEnabledInRegistry("TLS 1.0")
    End Function
    Public Shared Function isTLS11Enable() As Boolean
        Return IsProtocolEnabledInRegistry("TLS 1.1")
    End Function
    Public Shared Function isTLS12Enable() As Boolean
        Return IsProtocolEnabledInRegistry("TLS 1.2")
    End Function
    Public Shared Function isTLS13Enable() As Boolean
        If 13 = 0 Then
            Return IsProtocolEnabledInRegistry("TLS 1.3")
        End If
        Return True
    End Function

    ''' <summary>
    ''' Server editions compare ServerVersion against the server minimum, and all other editions
    ''' compare DesktopVersion against the desktop minimum.
    ''' </summary>
    Public Shared Function isWindowsTLS13() As Boolean
        If Windows.VersionType = Windows.TypeWindowsVersion.Server Then
            If Windows.ServerVersion >= Windows.MinVersionTLS13.Server Then Return True
            Return False

        End If
        If Windows.DesktopVersion >= Windows.MinVersionTLS13.Desktop Then
            Return True
        End If
        Return False
    End Function

#End Region

#Region "Date"
    ''' <summary>
    ''' Gives the seconds elapsed since 1970-01-01 00:00 as an unsigned value, e.g. 1970-01-02 00:00
    ''' gives 86400.
    ''' </summary>
    Public Shared Function ConvertDateToUnix(value As DateTime) As UInteger
        Dim eDate As TimeSpan = value - New DateTime(1970, 01, 01, 0, 0, 0, 0)
        Return CUInt(eDate.TotalSeconds)
    End Function

    ''' <summary>
    ''' Reverses ConvertDateToUnix, so 86400 yields 1970-01-02 00:00.
    ''' </summary>
    Public Shared Function ConvertUnixToDate(value As UInteger) As DateTime
        Dim output As New DateTime(1970, 01, 01, 0, 0, 0)
        Return output.AddSeconds(value)
    End Function

#End Region

#Region "Hash"
    ''' <summary>
    ''' Computes MD5 over the ASCII bytes and writes each of the 16 result bytes as two lowercase
    ''' hex digits, giving 32 characters.
    ''' </summary>
    Public Shared Function Hash(value As String) As String
        Dim output As String = String.Empty

        Dim bytes() As Byte = MD5.Create.ComputeHash(Text.Encoding.ASCII.GetBytes(value))
        For Each bytesSelected As Byte In bytes
            output &= bytesSelected.ToString("x2")
        Next

        Return output
    End Function

#End Region

    ''' <summary>
    ''' Returns True when an Application log entry is timestamped later than midnight at the start
    ''' of thresholdTime's day.
    ''' </summary>
    Public Shared Function TimeManipulation(thresholdTime As Date) As Boolean
        Dim thresholdDate As Date
        With thresholdTime
            thresholdDate = New Date(.Year, .Month, .Day, 0, 0, 0)
        End With
        Dim logApplication As EventLog = New EventLog("Application")

        Dim cancelManipulation As Boolean = False
        Try
            ' First scans backward over the newest entries, at most 1000. Any read error ends the
            ' scan silently, keeping the flag as found so far.
            For counter As Double = logApplication.Entries.Count - 1 To logApplication.Entries.Count - IIf(logApplication.Entries.Count > 1000, 1000, logApplication.Entries.Count) Step -1
                If logApplication.Entries(CInt(counter)).TimeGenerated > thresholdDate Then
                    cancelManipulation = True
                    Exit For
                End If
            Next
        Catch ex As Exception
        End Try

        Try
            If Not cancelManipulation Then
                ' Runs only if nothing newer was found, and scans forward from the oldest entries
                ' with the same cap.
                For counter As Double = 0 To IIf(logApplication.Entries.Count > 1000, 1000, logApplication.Entries.Count) Step 1
                    If logApplication.Entries(CInt(counter)).TimeGenerated > thresholdDate Then
                        cancelManipulation = True
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
        End Try

        Return cancelManipulation
    End Function

End Class
