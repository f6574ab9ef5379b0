Public Class LogUtils
    ''' <summary>
    ''' The whole exception: type, message, inner exceptions and stack trace.
    ''' </summary>
    Public Shared Function GetExceptionData(ex As Exception) As String
        Return ex.ToString()
    End Function
End Class

''' <summary>
''' Texts of the configuration-file watch (Service.ConfigWatch.vb). Target is the WMI event
''' property that holds the new instance.
''' </summary>
Public Class Texts
    Public Const Target As String = "TargetInstance"
    Public Const StartLoadingNewConfigFiles As String = "New configuration file detected. Loading configuration files."
    Public Const LoadConfigFilesError As String = "Error loading configuration files: "
    Public Const StoppingServices As String = "Stopping services."
    Public Const LoadedConfigFiles As String = "Configuration files loaded."
    Public Const Desconocido As String = "Desconocido"
    Public Const WatcherError As String = "File watcher error: "
End Class

Partial Public Class Service

    ''' <summary>
    ''' Logger.WriteLog under the name the performance timer uses; returns the message.
    ''' </summary>
    Private Shared Function LogManager(appLog As Logger, pNivel As Logger.TipoMensaje, sMensaje As String, forceoutput As Boolean) As String
        Return Logger.WriteLog(appLog, pNivel, sMensaje, forceoutput)
    End Function

    Private Shared Function LogManager(appLog As Logger, pNivel As Logger.TipoMensaje, sMensaje As String, detail As String, forceoutput As Boolean) As String
        Return Logger.WriteLog(appLog, pNivel, sMensaje, detail, forceoutput)
    End Function

    ''' <summary>
    ''' Writes a scan task's event to the log file under its code, as Logger.Debug does.
    ''' </summary>
    Private Shared Sub LogTaskEvent(code As String, sMensaje As String, Data As List(Of String))
        GlobalVariables.LogApp.Debug(code, sMensaje, Data)
    End Sub

End Class

Partial Public Module Funciones

    ''' <summary>
    ''' Writes one entry of the given type to the event log under the program's source, as
    ''' Logger does.
    ''' </summary>
    Sub WriteToEvent(sMensaje As String, entryType As EventLogEntryType)
        EventLog.WriteEntry(My.Application.Info.AssemblyName, sMensaje, entryType)
    End Sub

End Module
