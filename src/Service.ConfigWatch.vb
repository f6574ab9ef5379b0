Imports System.IO
Imports System.Management
Imports System.ServiceProcess

Partial Public Class Service
    Inherits ServiceBase

    Private Sub OnWmiEventArrived(e As Object, f As EventArrivedEventArgs)
        ' Events that arrive before setup completes are dropped, not queued for later.
        If GlobalVariables.SetupCompleted Then
            'Config file new was created
            GlobalVariables.LogApp.Write(Logger.TipoMensaje.Informacion, Texts.StartLoadingNewConfigFiles, GlobalVariables.LogDebug)
            Dim ev As ManagementBaseObject = DirectCast(f.NewEvent(Texts.Target), ManagementBaseObject)
            Try
                ' Cast or scan failures are logged as errors and swallowed here, and the end message
                ' is written only after a scan that succeeded.
                ScanFiles(CStr(ev("Name")), CStr(ev("Drive")), CStr(ev("Path")))
                GlobalVariables.LogApp.Write(Logger.TipoMensaje.Informacion, Texts.LoadedConfigFiles, GlobalVariables.LogDebug)
            Catch ex As Exception
                GlobalVariables.LogApp.Write(Logger.TipoMensaje.Error, Texts.LoadConfigFilesError & LogUtils.GetExceptionData(ex), {Texts.StoppingServices}, GlobalVariables.LogDebug)
            Finally
                ' Disposed whether or not the scan succeeded.
                If ev IsNot Nothing Then ev.Dispose()
            End Try
        End If
    End Sub
    Private Shared Sub OnWatcherError(e As Object, f As ErrorEventArgs)
        If GlobalVariables.LogDebug Then GlobalVariables.LogApp.Write(Texts.Desconocido, Texts.WatcherError & LogUtils.GetExceptionData(f.GetException), Nothing)
    End Sub
End Class
