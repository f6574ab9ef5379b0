' Writes program messages to the Windows event log, the console and a log file in a folder that
' PleskPathLog chooses, filtered by a minimum level and routed by the Tipo setting. All Reg
' overloads funnel into the four-argument Reg, which picks an event ID, writes the event entry
' with extra data lines, then hands the same message to FileLog. Debug writes straight to the same
' file under a caller-given code instead of a level. Extra data lists passed in are emptied after
' they are written, so callers must not reuse them.
Imports System.Text

Public Class Logger
    Implements IDisposable

    ''' <summary>
    ''' Levels are ordered HIDE lowest to ERROR highest, and Reg filters with &gt;=, so the order of
    ''' the first six members matters; the aliases share those values and filter identically.
    ''' </summary>
    Public Enum TipoMensaje
        HIDE
        DEBUG
        INFO
        TEXT
        ALERT
        [ERROR]
        ' Names other parts of the program use for the levels above.
        Informacion = INFO
        MensajeInfo = INFO
        TechInfo = DEBUG
        Advertencia = ALERT
        Aviso = ALERT
        Warning = ALERT
        Critico = [ERROR]
        MensajeError = [ERROR]
    End Enum

    ''' <summary>
    ''' With FILE only the file is written; EVENTS and BOTH write event log and file; EVENTSDEBUG
    ''' writes console and event log; with CONSOLE no branch in Reg writes anything.
    ''' </summary>
    Public Enum TipoLog
        FILE
        CONSOLE
        BOTH
        EVENTS
        EVENTSDEBUG
    End Enum

    Private Shared iFileNum As Integer

    ''' <summary>
    ''' Default ALERT means only ALERT and ERROR pass the filter unless forceoutput is set.
    ''' </summary>
    Private _Nivel As Logger.TipoMensaje = TipoMensaje.ALERT

    Private _TipoLog As Logger.TipoLog = TipoLog.CONSOLE

    Private _Enable As Boolean = True

    Private _PleskPathLog As Boolean = False

    Private rm As New Resources.ResourceManager("Resources.Idiomas", GetType(My.Resources.Resources).Assembly)

    ''' <summary>
    ''' Both Debug and FileLog build their path from this folder, so it must end with the BarraDir
    ''' resource string.
    ''' </summary>
    Private sLogFolder As String = String.Concat(My.Application.Info.DirectoryPath, rm.GetString("BarraDir"))

    Private disposedValue As Boolean

    Public Property PleskPathLog As Boolean
        Get
            Return _PleskPathLog
        End Get
        Set(value As Boolean)
            ' True uses the current working directory plus the PleskLogFile resource; false uses
            ' the application directory, and the BarraDir suffix is added only if missing.
            If value Then
                sLogFolder = String.Concat(CurDir(), rm.GetString("PleskLogFile"))
            Else
                sLogFolder = My.Application.Info.DirectoryPath
            End If
            If Not String.IsNullOrEmpty(sLogFolder) Then
                If Not sLogFolder.EndsWith(rm.GetString("BarraDir")) Then
                    sLogFolder &= rm.GetString("BarraDir")
                End If
            End If
            _PleskPathLog = value
        End Set
    End Property

    Public Property Nivel As Logger.TipoMensaje
        Get
            Return _Nivel
        End Get
        Set(value As Logger.TipoMensaje)
            _Nivel = value
        End Set
    End Property

    Public Property Tipo As Logger.TipoLog
        Get
            Return _TipoLog
        End Get
        Set(value As Logger.TipoLog)
            _TipoLog = value
        End Set
    End Property

    Public Property Enable As Boolean
        Get
            Return _Enable
        End Get
        Set(value As Boolean)
            _Enable = value
        End Set
    End Property

    ''' <summary>
    ''' Every overload returns the message unchanged so a caller can log and reuse it in one
    ''' expression.
    ''' </summary>
    Public Overloads Function Reg(pNivel As Logger.TipoMensaje, sMensaje As String) As String
        Reg(pNivel, sMensaje, Nothing, False)
        Return sMensaje
    End Function

    Public Overloads Function Reg(pNivel As Logger.TipoMensaje, sMensaje As String, Optional forceoutput As Boolean = False) As String
        Reg(pNivel, sMensaje, Nothing, forceoutput)
        Return sMensaje
    End Function

    ''' <summary>
    ''' Disabled loggers return at once, before any filtering or output.
    ''' </summary>
    Public Overloads Function Reg(pNivel As Logger.TipoMensaje, sMensaje As String, Optional Data As List(Of String) = Nothing, Optional forceoutput As Boolean = False) As String
        If Not Me._Enable Then
            Return sMensaje
        End If
        ' Event ID chosen here: 2 by default, 1 for DEBUG and the listed message texts, 0 for
        ' HIDE; later checks override earlier ones, so TEXT or forceoutput always ends at 2 (a
        ' HIDE message with forceoutput gets 2).
        Dim iNivelLocal As Integer = 2
        If InStr(1, sMensaje, "Error al Obtener Respuesta de", CompareMethod.Text) > 0 Then
            iNivelLocal = 1
        End If
        If InStr(1, sMensaje, "Dibuja formulario", CompareMethod.Text) > 0 Then
            iNivelLocal = 1
        End If
        If pNivel = TipoMensaje.DEBUG Then
            iNivelLocal = 1
        End If
        If pNivel = TipoMensaje.HIDE Then
            iNivelLocal = 0
        End If
        'Historico silencia
        If InStr(1, sMensaje, "Sincroniza sistema Email", CompareMethod.Text) > 0 OrElse InStr(1, sMensaje, rm.GetString("SincronizaAgendaMensaje"), CompareMethod.Text) > 0 Then
            iNivelLocal = 1
        End If
        If pNivel = TipoMensaje.TEXT Then 'Imprimir por consola y archivo
            iNivelLocal = 2
        End If
        If forceoutput Then
            iNivelLocal = 2
        End If

        If pNivel >= _Nivel AndAlso _TipoLog = TipoLog.EVENTSDEBUG Then
            Console.WriteLine(String.Concat(rm.GetString("EVENTSOURCE"), _TipoLog.ToString(), rm.GetString("Tabulado"), sMensaje))
        End If

        ' forceoutput bypasses both the level filter and the Tipo routing.
        If forceoutput OrElse pNivel >= _Nivel AndAlso (_TipoLog = TipoLog.EVENTS OrElse _TipoLog = TipoLog.EVENTSDEBUG OrElse _TipoLog = TipoLog.BOTH) Then
            'Esto se hace para que siempre se registre en el LOG de eventos.
            Dim etMuestraEvento As EventLogEntryType
            Select Case pNivel
                Case TipoMensaje.HIDE
                    etMuestraEvento = EventLogEntryType.Warning
                Case TipoMensaje.DEBUG
                    etMuestraEvento = EventLogEntryType.SuccessAudit
                Case TipoMensaje.INFO, TipoMensaje.TEXT
                    etMuestraEvento = EventLogEntryType.Information
                Case TipoMensaje.ALERT
                    etMuestraEvento = EventLogEntryType.Error
                Case TipoMensaje.ERROR
                    etMuestraEvento = EventLogEntryType.FailureAudit
            End Select
            Dim sNombreMaquina As Object = My.Application.Info.AssemblyName
            If Not EventLog.SourceExists(CStr(sNombreMaquina)) Then
                EventLog.CreateEventSource(CStr(sNombreMaquina), rm.GetString("NombreLog"))
            End If
            Dim Data2 As New List(Of String)
            ' Data lines are capped so the running total of characters stays near this limit.
            Dim MaxBuffer As Integer = 32766
            Dim iRestanteOnly As Object

            Dim sSalida As String = Left(sMensaje, MaxBuffer)
            Dim iAcumulado As String = CStr(Len(sSalida))

            Data2.Add(sSalida)
            If Data IsNot Nothing Then
                For Each cadena As String In Data
                    ' Example: a 32760-character message leaves 6; a data item filtered to 10
                    ' characters is cut to 6 plus CrLf, the total becomes 32768, and the next item
                    ' stops the loop.
                    iRestanteOnly = MaxBuffer - CInt(iAcumulado)
                    If iRestanteOnly - 2 <= 0 Then Exit For
                    Dim Corchetes As String = TruncarLineaLog(cadena)
                    If CInt(iAcumulado) + Len(Corchetes) > MaxBuffer Then
                        Corchetes = Left(Corchetes, CInt(iRestanteOnly)) & vbCrLf
                    End If
                    iAcumulado = CStr(CInt(iAcumulado) + Len(Corchetes))
                    Data2.Add(Corchetes)
                Next
            End If
            ' The event log source is the assembly name, registered under the NombreLog resource
            ' log if it did not exist.
            EventLog.WriteEvent(sNombreMaquina, New EventInstance(iNivelLocal, 0, etMuestraEvento), Data2.ToArray())
            Data2.Clear()
            ' Data is emptied here, so the FileLog call below receives an empty list whenever the
            ' event branch ran.
            If Not IsNothing(Data) Then
                Data.Clear()
            End If
        End If
        If forceoutput OrElse pNivel >= _Nivel AndAlso (_TipoLog = TipoLog.FILE OrElse _TipoLog = TipoLog.EVENTS OrElse _TipoLog = TipoLog.BOTH) Then
            FileLog(pNivel, sMensaje, Data)
        End If

        Return sMensaje
    End Function

    ''' <summary>
    ''' Unlike FileLog, this writes regardless of Enable, Nivel and Tipo, tagging the line with the
    ''' given code.
    ''' </summary>
    Public Sub Debug(code As String, sMensaje As String, Optional Data As List(Of String) = Nothing)
        Dim PathFile As String = String.Concat(sLogFolder, My.Application.Info.AssemblyName, rm.GetString("Historico"))
        Try
            Dim statusMsg As String = String.Empty
            statusMsg = String.Concat(Date.Now.ToString(), rm.GetString("Tabulado"), code, rm.GetString("Tabulado"))
            statusMsg = String.Concat(statusMsg, sMensaje)
            If Not IsNothing(Data) Then
                ' Data items are comma-joined between the IncluyeParams and FinLlaves resource
                ' strings.
                statusMsg = String.Concat(statusMsg, rm.GetString("IncluyeParams"), Join(Data.ToArray(), ","), rm.GetString("FinLlaves"))
            End If

            WriteFileandClose(PathFile, statusMsg & vbCrLf, True)
            If Not IsNothing(Data) Then
                Data.Clear()
            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Each line is timestamp, tab resource, level name, tab resource, then the message and any
    ''' joined data.
    ''' </summary>
    Private Sub FileLog(pNivel As Logger.TipoMensaje, sMensaje As String, Optional Data As List(Of String) = Nothing)
        Dim PathFile As String = String.Concat(sLogFolder, My.Application.Info.AssemblyName, rm.GetString("Historico"))
        Try
            Dim statusMsg As String = String.Empty
            statusMsg = String.Concat(Date.Now.ToString(), rm.GetString("Tabulado"), pNivel.ToString(), rm.GetString("Tabulado"))
            statusMsg = String.Concat(statusMsg, sMensaje)
            If Not IsNothing(Data) Then
                statusMsg = String.Concat(statusMsg, rm.GetString("IncluyeParams"), Join(Data.ToArray(), ","), rm.GetString("FinLlaves"))
            End If

            WriteFileandClose(PathFile, statusMsg & vbCrLf, True)
            If Not IsNothing(Data) Then
                Data.Clear()
            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Returns empty for Nothing or empty input, otherwise keeps only digits, ASCII letters, double
    ''' quotes and lone CR or LF.
    ''' </summary>
    Private Function TruncarLineaLog(Data As String) As String
        Dim Salida As New StringBuilder
        If Data Is Nothing OrElse Data = String.Empty Then
            Return String.Empty
        End If

        ' CrLf pairs are removed first; a CR or LF that is not part of a pair survives the filter
        ' below. Example: "a-b" CrLf "c" becomes "abc".
        Data = Data.Replace(ControlChars.CrLf, "")
        Dim intCodigoAscci As Integer
        For i As Integer = 0 To Len(Data) - 1 Step 1
            intCodigoAscci = AscW(Data.Chars(i))
            If intCodigoAscci = 10 OrElse
                intCodigoAscci = 13 OrElse
                intCodigoAscci = 34 OrElse
                (intCodigoAscci >= 48 AndAlso intCodigoAscci <= 57) OrElse
                (intCodigoAscci >= 65 AndAlso intCodigoAscci <= 90) OrElse
                (intCodigoAscci >= 97 AndAlso intCodigoAscci <= 122) Then
                Salida.Append(ChrW(intCodigoAscci))
            End If
        Next
        Return Salida.ToString()
    End Function

    ''' <summary>
    ''' Only marks the instance disposed once; there is no other cleanup.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            disposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' No cambie este código. Coloque el código de limpieza en el método "Dispose(disposing As Boolean)".
        Dispose(disposing:=True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
