' Samples system-wide CPU load and physical memory use for whichever enable flags are set, caching
' results in fields that the read-only properties return. Init takes a full sample and creates the
' CPU counter; it runs from the constructor when either flag is set, or from Start. Refresh
' updates the cached values using the existing counter and the memory total captured by Init, so
' Init must run first. Dispose releases the counter.
Imports System.Diagnostics.PerformanceCounter

Public Class Performance
    Implements IDisposable

    ''' <summary>
    ''' Each instance's own. Each Init disposes the one it replaces, and Dispose disposes it.
    ''' </summary>
    Private _cpuCounter As Diagnostics.PerformanceCounter
    ''' <summary>
    ''' Whole percent; Refresh sets it to -1 when a CPU read fails.
    ''' </summary>
    Private _cpuPercent As Integer = 0
    Private _ramPercent As Integer = 0
    Private _availableRAM As Long = 0
    Private _totalRAM As Long = 0
    ''' <summary>
    ''' Byte counts from My.Computer.Info; the total is read only in Init, and Refresh reuses it.
    ''' </summary>
    Private _totalVisibleMemorySize As ULong = 0
    Private _freePhysicalMemory As ULong = 0

    ''' <summary>
    ''' Changes take effect only at the next Init or Refresh; setting EnableCPU alone does not
    ''' create the counter.
    ''' </summary>
    Private _enableCPU As Boolean = False
    Private _enableRAM As Boolean = False

    ' Flag: Has Dispose already been called? 
    Dim disposed As Boolean

    Public Sub New(Optional enableCPU As Boolean = False, Optional enableRAM As Boolean = False)
        _enableCPU = enableCPU
        _enableRAM = enableRAM
        If _enableCPU OrElse _enableRAM Then
            Init()
        End If
    End Sub

    Private Sub Init(Optional e As Boolean = True)
        Try
            If _enableRAM Then
                _totalVisibleMemorySize = My.Computer.Info.TotalPhysicalMemory
                _freePhysicalMemory = My.Computer.Info.AvailablePhysicalMemory
                _totalRAM = Math.Round((_totalVisibleMemorySize / 1024), 0)
                _availableRAM = Math.Round((_freePhysicalMemory / 1024), 0)
                ' Free share is rounded to two decimals through a formatted string, then taken
                ' from 100: 2 GB free of 8 GB gives 25.00, so 75.
                _ramPercent = CInt(100 - CDbl(FormatNumber((_freePhysicalMemory * 100) / _totalVisibleMemorySize, 2)))
            End If

            If _enableCPU Then
                If Not IsNothing(_cpuCounter) Then _cpuCounter.Dispose()
                _cpuCounter = New Diagnostics.PerformanceCounter("Processor Information", "% Processor Time", "_Total")
                _cpuPercent = CInt(_cpuCounter.NextValue)
                ' A new counter's first NextValue usually reads 0 because it needs two samples;
                ' waiting a second gives a real reading but blocks the caller.
                If _cpuPercent = 0 Then
                    System.Threading.Thread.Sleep(1000)
                    _cpuPercent = CInt(_cpuCounter.NextValue)
                End If
            End If
        Catch ex As Exception
            ' The first failure is logged and retried once with logging off; a second failure is
            ' swallowed, leaving earlier values in place.
            If e Then
                Utils.Info("error", "Failed to load performance counter. If this persists you may need to disable this by editing config.xml", VarWrap("EnablePerformanceCounters", _enableCPU))
                Init(False)
            End If
        End Try
    End Sub

    Public Sub Refresh()
        If _enableCPU Then
            Try
                ' Throws if the counter was never created, such as when EnableCPU is turned on
                ' without a later Start; the catch then reports -1.
                _cpuPercent = CInt(_cpuCounter.NextValue)
            Catch ex As Exception
                _cpuPercent = -1
            End Try
        End If
        If _enableRAM Then
            ' Failures are ignored here, keeping the previous RAM values.
            Try
                _freePhysicalMemory = My.Computer.Info.AvailablePhysicalMemory
                _availableRAM = Math.Round((_freePhysicalMemory / 1024), 0)
                _ramPercent = CInt(100 - CDbl(FormatNumber((_freePhysicalMemory * 100) / _totalVisibleMemorySize, 2)))
            Catch ex As Exception
            End Try
        End If
    End Sub

    Public WriteOnly Property EnableCPU As Boolean
        Set(value As Boolean)
            _enableCPU = value
        End Set
    End Property

    Public WriteOnly Property EnableRAM As Boolean
        Set(value As Boolean)
            _enableRAM = value
        End Set
    End Property

    Public Sub Start()
        Init()
    End Sub

    Public ReadOnly Property CPU As String
        Get
            Return _cpuPercent.ToString
        End Get
    End Property

    Public ReadOnly Property RAM As String
        Get
            Return _ramPercent.ToString
        End Get
    End Property

    Public ReadOnly Property TotalRAM As Long
        Get
            Return _totalRAM
        End Get
    End Property

    Public ReadOnly Property AvailableRAM As Long
        Get
            Return _availableRAM
        End Get
    End Property


    ' Implement IDisposable.
    ' Do not make this method virtual.
    ' A derived class should not be able to override this method.
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' Take yourself off the Finalization queue 
        ' to prevent finalization code for this object
        ' from executing a second time.
        GC.SuppressFinalize(Me)
    End Sub

    Protected Overridable Overloads Sub Dispose(disposing As Boolean)
        ' Check to see if Dispose has already been called.
        If Not Me.disposed Then
            ' Releases the counter whatever disposing is; the disposed flag makes repeat calls do
            ' nothing.
            If Not IsNothing(_cpuCounter) Then _cpuCounter.Dispose()
            Me.disposed = True
        End If
    End Sub

End Class
