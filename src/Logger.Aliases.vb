''' <summary>
''' The other names callers use for Logger's own calls. Each one hands its arguments to Reg or
''' Debug, so level, destination, event log and file work as they do there.
''' </summary>
Partial Public Class Logger

    ''' <summary>
    ''' A single detail text becomes the one-item Data list that Reg takes.
    ''' </summary>
    Private Shared Function DetailList(detail As String) As List(Of String)
        Return New List(Of String) From {detail}
    End Function

    Public Function Log(pNivel As Logger.TipoMensaje, sMensaje As String, Optional forceoutput As Boolean = False) As String
        Return Reg(pNivel, sMensaje, forceoutput)
    End Function

    Public Function Log(pNivel As Logger.TipoMensaje, sMensaje As String, detail As String, forceoutput As Boolean) As String
        Return Reg(pNivel, sMensaje, DetailList(detail), forceoutput)
    End Function

    Public Sub Write(code As String, sMensaje As String, Data As List(Of String))
        Debug(code, sMensaje, Data)
    End Sub

    Public Function Write(pNivel As Logger.TipoMensaje, sMensaje As String, Optional forceoutput As Boolean = False) As String
        Return Reg(pNivel, sMensaje, forceoutput)
    End Function

    Public Function Write(pNivel As Logger.TipoMensaje, sMensaje As String, Data As String(), forceoutput As Boolean) As String
        Return Reg(pNivel, sMensaje, Data.ToList(), forceoutput)
    End Function

    Public Function WriteLog(pNivel As Logger.TipoMensaje, sMensaje As String) As String
        Return Reg(pNivel, sMensaje)
    End Function

    Public Function AddToLog(pNivel As Logger.TipoMensaje, sMensaje As String, Optional forceoutput As Boolean = False) As String
        Return Reg(pNivel, sMensaje, forceoutput)
    End Function

    Public Function AddToLog(pNivel As Logger.TipoMensaje, sMensaje As String, detail As String, Optional forceoutput As Boolean = False) As String
        Return Reg(pNivel, sMensaje, DetailList(detail), forceoutput)
    End Function

    Public Function LogMultiline(pNivel As Logger.TipoMensaje, sMensaje As String, Data As List(Of String), forceoutput As Boolean) As String
        Return Reg(pNivel, sMensaje, Data, forceoutput)
    End Function

    Public Sub [Error](code As String, sMensaje As String, Data As List(Of String))
        Debug(code, sMensaje, Data)
    End Sub

    Public Sub AddLog(code As String, sMensaje As String, Data As List(Of String))
        Debug(code, sMensaje, Data)
    End Sub

    ''' <summary>
    ''' Forced, so the message goes to the event log and the file whatever Nivel and Tipo say.
    ''' </summary>
    Public Function WriteAndLogEvent(pNivel As Logger.TipoMensaje, sMensaje As String) As String
        Return Reg(pNivel, sMensaje, True)
    End Function

    Public Function WriteAndLogEvent(sMensaje As String) As String
        Return WriteAndLogEvent(TipoMensaje.INFO, sMensaje)
    End Function

    Public Shared Function WriteLog(appLog As Logger, pNivel As Logger.TipoMensaje, sMensaje As String, forceoutput As Boolean) As String
        Return appLog.Reg(pNivel, sMensaje, forceoutput)
    End Function

    ''' <summary>
    ''' The previous message goes with this one as its Data item.
    ''' </summary>
    Public Shared Function WriteLog(appLog As Logger, pNivel As Logger.TipoMensaje, sMensaje As String, previous As String, forceoutput As Boolean) As String
        Return appLog.Reg(pNivel, sMensaje, DetailList(previous), forceoutput)
    End Function

    Public Shared Function EscribirLog(appLog As Logger, pNivel As Logger.TipoMensaje, sMensaje As String, forceoutput As Boolean) As String
        Return WriteLog(appLog, pNivel, sMensaje, forceoutput)
    End Function

    Public Shared Sub Debug(appLog As Logger, code As String, sMensaje As String, Data As List(Of String))
        appLog.Debug(code, sMensaje, Data)
    End Sub

    Public Shared Function GetMessage(ex As Exception) As String
        Return ex.Message
    End Function

    ''' <summary>
    ''' Logs the whole exception (type, message and stack trace) on the application log.
    ''' </summary>
    Public Shared Sub LogError(ex As Exception)
        GlobalVariables.LogApp.Reg(TipoMensaje.ERROR, LogUtils.GetExceptionData(ex))
    End Sub

End Class
