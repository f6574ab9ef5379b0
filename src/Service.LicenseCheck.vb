' Runs the service's licence and version check. It posts machine and version details as HTTP
' headers, parses the JSON reply and acts on what it contains. If the reply flags the licence as
' blocked, it stops every timer and the process watcher, writes a lock file and ends the process.
' Otherwise it compares the local backend and mobile versions with the remote ones and writes an
' update marker file when an update is due. Any licence strings in the reply are stored encrypted,
' and CheckPleskLicense then validates them again. Every lookup key, path and message comes from
' ParametrosSistema, so it must hold all of them before this runs.
Imports System.ComponentModel
Imports System.ServiceProcess
Imports System.IO
Imports System.Management

Partial Public Class Service
    Inherits System.ServiceProcess.ServiceBase

    Private Sub CheckLicense()
        ' Debug only controls whether log entries are written. It is computed before the Try, so a
        ' non-numeric DebugLog value throws to the caller instead of being logged here.
        Dim Debug As Boolean = (CInt(ParametrosSistema.Item("DebugLog")) = 1)
        Dim pathSistema As String
        ' PathActualizacion also holds the decision. Empty means there is nothing to do.
        ' RutaBloquearVersion means a newer mobile version may require blocking.
        ' RutaActualizarVersion means the update marker must be written.
        Dim PathActualizacion As String = String.Empty

        Try

            Logger.EscribirLog(GlobalVariables.LogApp, Logger.TipoMensaje.Informacion, "Proceso Inicio", Debug)
            Dim json As JSONObject
            Dim VersionBackEnd, VersionMobile, LicenciaPlesk, LicenciaModulo As String
            ' The request has its own Try, so network failures are logged with their own message
            ' and end the check before any local state is touched.
            Try
                Using Http As New HttpManager("")
                    Http.SetMethod(HttpManager.Metodo.Post)
                    Http.SetPath("/xmlrpc")
                    Http.SetContentType(ParametrosSistema.Item("ContentType"))
                    Http.AddHeader(ParametrosSistema.Item("UserAgent"), GlobalVariables.UserAgent)
                    Http.AddHeader(ParametrosSistema.Item("xPleskVersion"), GlobalVariables.VersionPlesk)
                    Http.AddHeader(ParametrosSistema.Item("xElriZoVersion"), GlobalVariables.VersionApp)
                    Http.AddHeader(ParametrosSistema.Item("xElriZoFrom"), GlobalVariables.MachineName)
                    Http.AddHeader(ParametrosSistema.Item("xOSVersion"), GlobalVariables.OSVersion)
                    Http.AddHeader(ParametrosSistema.Item("xProcessor"), GlobalVariables.Procesor)
                    Http.AddHeader(ParametrosSistema.Item("xNameServer"), GlobalVariables.NameServer)
                    Http.AddHeader(ParametrosSistema.Item("xNetServer"), GlobalVariables.NetServer)
                    Http.AddHeader(ParametrosSistema.Item("xMEMORY"), GlobalVariables.MemoryRAM)

                    Http.SetBody("")

                    ' Only an Ok code lets the body through. Any other code is logged with its
                    ' numeric value, and the method returns without changing licence or update
                    ' state.
                    If Http.GetCode = HttpManager.CodigoRespuesta.Ok Then
                        pathSistema = Http.GetBody
                    Else
                        Logger.EscribirLog(GlobalVariables.LogApp, Logger.TipoMensaje.Critico, ParametrosSistema.Item("ErrConsultandoInfoDorriro") & CStr(Http.GetCode), Debug)
                        Exit Sub
                    End If
                End Using
            Catch ex As Exception
                Logger.EscribirLog(GlobalVariables.LogApp, Logger.TipoMensaje.Critico, ParametrosSistema.Item("ExceptionConsultandoInfoDorriro") & ex.Message, Debug)
                Exit Sub
            End Try

            'Obtengo los valores de la respuesta
            json = New JSONObject("")
            json.Parse(pathSistema)
            VersionBackEnd = GetFileVersion(ParametrosSistema.Item("SecReqBackEnd"))
            VersionMobile = GetModuleVersion(ParametrosSistema.Item("SecReqMobile"))
            ' If a key is missing from the reply, the value stays empty, and storing that licence
            ' is skipped later on.
            LicenciaPlesk = String.Empty
            LicenciaModulo = String.Empty

            If json.ContainsKey(ParametrosSistema.Item("LicenciaPlesk")) Then
                LicenciaPlesk = CStr(json.Item(ParametrosSistema.Item("LicenciaPlesk")).Value)
            End If

            If json.ContainsKey(ParametrosSistema.Item("LicenciaModulo")) Then
                LicenciaModulo = CStr(json.Item(ParametrosSistema.Item("LicenciaModulo")).Value)
            End If

            ' A true flag from the server forces the update path even when versions match. Because
            ' it fills PathActualizacion, it also suppresses the backend comparison below.
            If json.ContainsKey(ParametrosSistema.Item("ActualizarVersion")) Then
                If json.Item(ParametrosSistema.Item("ActualizarVersion")).Value = ParametrosSistema.Item("ValorVerdadero") Then
                    PathActualizacion = ParametrosSistema.Item("RutaActualizarVersion")
                End If
            End If

            ' Verbose logging is switched off and each timer and the watcher are stopped if they
            ' were created, so no further ticks run while the lock file is written. The End
            ' statement then ends the process right after Me.Stop.
            If json.ContainsKey(ParametrosSistema.Item("LicenciaBloqueada")) Then
                If json.Item(ParametrosSistema.Item("LicenciaBloqueada")).Value = ParametrosSistema.Item("ValorVerdadero") Then
                    Singletons.AppSettings.IsVerboseLogging = False
                    If Not IsNothing(_processWatcher) Then
                        _processWatcher.Stop()
                    End If
                    If Not IsNothing(_performanceTimer) Then
                        _performanceTimer.Stop()
                    End If
                    If Not IsNothing(_licenseTimer) Then
                        _licenseTimer.Stop()
                    End If
                    If Not IsNothing(_scanTimer) Then
                        _scanTimer.Stop()
                    End If
                    Logger.EscribirLog(GlobalVariables.LogApp, Logger.TipoMensaje.Critico, ParametrosSistema.Item("LicenciaBloqueada"), Debug)
                    File.WriteAllText(ParametrosSistema.Item("RutaBloqueo"), ParametrosSistema.Item("MensajeLicenciaBloqueada"))
                    Me.Stop()
                    End
                End If
            End If

            Logger.EscribirLog(GlobalVariables.LogApp, Logger.TipoMensaje.Informacion, ParametrosSistema.Item("RevisandoAplicacion"), Debug)

            ' The mobile comparison runs only when a local mobile version was found.
            If Not String.IsNullOrEmpty(VersionMobile) Then
                Dim versionRemotaMobile As Object = json.Item(ParametrosSistema.Item("VersionMobile")).Value
                Logger.EscribirLog(GlobalVariables.LogApp, Logger.TipoMensaje.Informacion, CStr(ParametrosSistema.Item("VersionRemota") & versionRemotaMobile), Debug)
                If Not String.IsNullOrEmpty(CStr(versionRemotaMobile)) Then
                    Dim RemoteVersionMobile As Version = New Version(CStr(versionRemotaMobile))
                    Dim LocalVersionMobile As Version = New Version(VersionMobile)
                    ' Version compares component by component as numbers. For example, remote
                    ' 2.10.0 against local 2.9.3 gives 1, so the block path is chosen. A malformed
                    ' string makes New Version throw; the outer Catch logs it, and the update file
                    ' and licence storage are skipped.
                    If RemoteVersionMobile.CompareTo(LocalVersionMobile) > 0 Then
                        PathActualizacion = ParametrosSistema.Item("RutaBloquearVersion")
                    End If
                End If
                ' This also fires when ActualizarVersion alone set the path, so the mobile module
                ' is marked for update.
                If Not String.IsNullOrEmpty(PathActualizacion) Then
                    MarcarActualizacion(ParametrosSistema.Item("VersionMobile"), Nothing)
                End If
            End If

            Logger.EscribirLog(GlobalVariables.LogApp, Logger.TipoMensaje.Informacion, ParametrosSistema.Item("RevisandoModulos"), Debug)

            ' The backend check only runs when no decision has been made yet, so at most one of
            ' the two modules gets marked in each pass.
            If String.IsNullOrEmpty(PathActualizacion) Then
                If Not String.IsNullOrEmpty(VersionBackEnd) Then
                    Dim versionRemotaBackEnd As Object = json.Item(ParametrosSistema.Item("SecReqBackEnd")).Value
                    If Not String.IsNullOrEmpty(CStr(versionRemotaBackEnd)) Then
                        Dim RemoteVersionPH As Version = New Version(CStr(versionRemotaBackEnd))
                        Dim LocalVersionPH As Version = New Version(VersionBackEnd)
                        If RemoteVersionPH.CompareTo(LocalVersionPH) > 0 Then
                            PathActualizacion = ParametrosSistema.Item("RutaActualizarVersion")
                        End If
                    End If
                    If Not String.IsNullOrEmpty(PathActualizacion) Then
                        MarcarActualizacion(ParametrosSistema.Item("SecReqBackEnd"), Nothing)
                    End If
                End If
            End If

            Logger.EscribirLog(GlobalVariables.LogApp, Logger.TipoMensaje.Informacion, ParametrosSistema.Item("RutaPublicacion") & PathActualizacion, Debug)

            If Not String.IsNullOrEmpty(PathActualizacion) Then
                ' A newer mobile version shuts the service down only if Licencia.EstaBloqueada
                ' returns true. Otherwise it falls back to a normal update.
                If PathActualizacion = ParametrosSistema.Item("RutaBloquearVersion") Then
                    If Licencia.EstaBloqueada() Then
                        Singletons.AppSettings.IsVerboseLogging = False
                        If Not IsNothing(_processWatcher) Then
                            _processWatcher.Stop()
                        End If
                        If Not IsNothing(_performanceTimer) Then
                            _performanceTimer.Stop()
                        End If
                        If Not IsNothing(_licenseTimer) Then
                            _licenseTimer.Stop()
                        End If
                        If Not IsNothing(_scanTimer) Then
                            _scanTimer.Stop()
                        End If
                        Logger.EscribirLog(GlobalVariables.LogApp, Logger.TipoMensaje.Critico, ParametrosSistema.Item("LicenciaBloqueada"), Debug)
                        File.WriteAllText(ParametrosSistema.Item("RutaBloqueo"), ParametrosSistema.Item("MensajeVersionBloqueada"))
                        Me.Stop()
                        End
                    End If
                    PathActualizacion = ParametrosSistema.Item("RutaActualizarVersion")
                End If
                ' The marker file in the application folder holds the configured content prefix
                ' followed by the chosen path.
                File.WriteAllText(AppContext.BaseDirectory & ParametrosSistema.Item("ArchivoActualizacion"), ParametrosSistema.Item("ContenidoActualizacion") & PathActualizacion)
                Logger.EscribirLog(GlobalVariables.LogApp, Logger.TipoMensaje.Informacion, AppContext.BaseDirectory & ParametrosSistema.Item("ArchivoGenerado") & PathActualizacion, Debug)
            End If

            ' Both licence strings may be present. Each is stored under its own key, so
            ' CheckPleskLicense(True) runs once for each string found.
            If Not String.IsNullOrEmpty(LicenciaPlesk) Then
                GlobalVariables.PleskModuleLicense = True
                Encryption.SetEncrypt(ParametrosSistema.Item("ModuloLicencia"), LicenciaPlesk)
                CheckPleskLicense(True)
            End If

            If Not String.IsNullOrEmpty(LicenciaModulo) Then
                GlobalVariables.PleskModuleLicense = True
                Encryption.SetEncrypt(ParametrosSistema.Item("LicenciaModulo"), LicenciaModulo)
                CheckPleskLicense(True)
            End If
        Catch ex As Exception
            ' Any failure after the request ends up here, including JSON parsing or version
            ' parsing. Markers or files already written earlier in the pass are left as they are.
            Logger.EscribirLog(GlobalVariables.LogApp, Logger.TipoMensaje.Critico, ParametrosSistema.Item("ExceptionRevisandoAplicacion") & ex.Message, Debug)
        End Try
    End Sub

#Region " Component Designer generated code "

    'UserService overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Finally makes sure the base class is disposed even if disposing the component container
        ' throws.
        Try
            If disposing Then
                If Not (_components Is Nothing) Then
                    _components.Dispose()
                End If
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' Required by the Component Designer

#End Region

End Class
