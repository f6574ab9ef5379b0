<Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class Service
    Inherits System.ServiceProcess.ServiceBase

    Private _includeEnabled As Boolean
    Private _excludeEnabled As Boolean
    Private _scanEnabled As Boolean
    ''' <summary>
    ''' Shared fields hold one value across all Service instances.
    ''' </summary>
    Private Shared _maxRetries As Integer
    Private Shared _retryDelay As Integer
    Private Shared _batchSize As Integer
    Private _fileList As Generic.List(Of String)
    Private _fileStates As Generic.Dictionary(Of String, Boolean)
    Private _stopRequested As Boolean
    Private _hasSettingsChanged As Boolean
    Private _startRequested As Boolean
    Private _diagnosticTicks As Integer
    Private _isSyncing As Boolean
    Friend WithEvents SettingsWatcher As IO.FileSystemWatcher
    Private _directoryWatchers As Generic.Dictionary(Of String, IO.FileSystemWatcher)
    Private _processWatcher As Management.ManagementEventWatcher
    ''' <summary>
    ''' ReadOnly fixes only the reference after construction; the contents can still change.
    ''' </summary>
    Private ReadOnly _ignoredPathsByRoot As Generic.Dictionary(Of String, Generic.List(Of String))
    Private ReadOnly _extensionMap As Generic.Dictionary(Of String, Generic.List(Of String))
    Private ReadOnly _excludedNames As Generic.List(Of String)
    Private _excludedFolders As Generic.List(Of String)
    Private _excludedExtensions As Generic.List(Of String)
    Private _includedExtensions As Generic.List(Of String)
    Private Shared _heartbeatCount As Integer
    ''' <summary>
    ''' System.Timers.Timer raises Elapsed on thread-pool threads, so these timers' handlers can run
    ''' at the same time and touch the same lists.
    ''' </summary>
    Private _heartbeatTimer As Timers.Timer
    Private Shared _cleanupCounter As Integer
    Private _performanceTimer As Timers.Timer
    Private _scanIntervalMinutes As Integer
    Private _licenseTimer As Timers.Timer
    Private _taskTimer As Timers.Timer
    Private _retryAttempts As Integer
    Private _scanTimer As Timers.Timer
    Private _components As System.ComponentModel.IContainer

    ''' <summary>
    ''' ByRef passes the structure's address, which SetServiceStatus requires. The handle must be
    ''' the service's status handle, such as ServiceBase.ServiceHandle.
    ''' </summary>
    Public Declare Auto Function SetServiceStatus Lib "advapi32.dll" (ByVal handle As IntPtr, ByRef serviceStatus As ServiceStatus) As Boolean

End Class
