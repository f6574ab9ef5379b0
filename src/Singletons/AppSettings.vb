' Holds process-wide settings as module fields, set in textual order on first access. Numbers come
' from ResourceBlob.ReadInt32 and text from StringTable.GetString, and each Boolean switch is true
' only when its integer is non-zero. Main reads DebugEnabled, Log and DiagnosticMode before the
' service runs.
Imports ElriZo
Namespace Global.Singletons
Friend Module AppSettings

    Friend ConfigPath As String
    Friend ServicePath As String
    Public ServiceVersion As String
    Friend StatusText As String
    Friend PerformancePhase As Integer = ResourceBlob.ReadInt32(15668)
    Friend RetryDelay As Integer = ResourceBlob.ReadInt32(15672)
    ''' <summary>
    ''' Derived from the executing assembly's file location plus a ResourceBlob flag, so it is fixed
    ''' once the module initializes.
    ''' </summary>
    Friend ApplicationPath As String = GetProgramPath(Reflection.Assembly.GetExecutingAssembly().Location, ResourceBlob.ReadInt32(15676) <> 0)
    Friend ClamBinPath As String = String.Empty
    Friend ClamConfigPath As String = String.Empty
    Friend ClamTempPath As String = String.Empty
    Friend ClamDatabasePath As String = String.Empty
    ''' <summary>
    ''' Filled from a 32-bit read, so the limit never exceeds Int32.MaxValue despite the Long type.
    ''' </summary>
    Friend MaxLogSize As Long = ResourceBlob.ReadInt32(15680)
    Friend SyncToken As Object = StringTable.GetString(10753)
    Friend DiagnosticMode As Integer = ResourceBlob.ReadInt32(15684)
    Public Log As ElriZo.Logger = New ElriZo.Logger()
    Public IsServiceEnabled As Boolean = ResourceBlob.ReadInt32(15688) <> 0
    Public DebugEnabled As Boolean = ResourceBlob.ReadInt32(15692) <> 0
    Public IsVerboseLogging As Boolean = ResourceBlob.ReadInt32(15696) <> 0
    Public ConfigDirectory As String = StringTable.GetString(12702)
    Public DataDirectory As String = StringTable.GetString(12702)
    Friend IsAutoStartEnabled As Boolean = ResourceBlob.ReadInt32(15700) <> 0

End Module
End Namespace
