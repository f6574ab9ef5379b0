' Declares a service status record laid out field by field for native service APIs, with the state
' values its current-state field holds.
Imports System.Configuration.Install
Imports System.Runtime.InteropServices
Imports System.Management
Imports System.ServiceProcess
#Region "Service API's"
''' <summary>
''' Sequential layout keeps the declared order, so moving or dropping a field shifts every later
''' field's native offset.
''' </summary>
<StructLayout(LayoutKind.Sequential)>
Public Structure ServiceStatus
    Public dwServiceType As Integer
    ''' <summary>
    ''' The enum is Integer-backed, so this field stays four bytes wide.
    ''' </summary>
    Public dwCurrentState As ServiceState
    Public dwControlsAccepted As Integer
    Public dwWin32ExitCode As Integer
    Public dwServiceSpecificExitCode As Integer
    Public dwCheckPoint As Integer
    Public dwWaitHint As Integer
End Structure

Public Enum ServiceState
    SERVICE_STOPPED = &H1
    SERVICE_START_PENDING = &H2
    SERVICE_STOP_PENDING = &H3
    SERVICE_RUNNING = &H4
    SERVICE_CONTINUE_PENDING = &H5
    SERVICE_PAUSE_PENDING = &H6
    SERVICE_PAUSED = &H7
End Enum
#End Region
