Imports System.IO
Imports System.ServiceProcess

Partial Public Class Service
    Inherits ServiceBase

    ''' <summary>
    ''' True for a path without an extension; AddFileToScan then marks it "NoExt" for the scanner.
    ''' </summary>
    Private Function SearchBinary(filePath As String) As Boolean
        Return Not Path.HasExtension(filePath)
    End Function

    ''' <summary>
    ''' Starts the ClamAV service (the same table entry the scheduled tick resets) when it is not
    ''' running, waiting up to the given seconds.
    ''' </summary>
    Private Sub ActivateFlexClamProc(timeoutSeconds As Integer)
        If Not SystemOS.Services.IsRunning(StringTable.GetString(9412)) Then
            SystemOS.Services.Reset(StringTable.GetString(9412), New TimeSpan(0, 0, timeoutSeconds))
        End If
    End Sub

    ''' <summary>
    ''' After repeated refusals, restarts the ClamAV service, waiting up to the given seconds.
    ''' </summary>
    Private Sub CheckFaultScan(timeoutSeconds As Integer)
        SystemOS.Services.Reset(StringTable.GetString(9412), New TimeSpan(0, 0, timeoutSeconds))
    End Sub

    ''' <summary>
    ''' Writes the notice to the application log as an error, whatever the log level.
    ''' </summary>
    Private Sub NotifyAdministrator(message As String, data As List(Of String))
        GlobalVariables.LogApp.Reg(Logger.TipoMensaje.ERROR, message, data, True)
    End Sub

    ''' <summary>
    ''' True when the file's MIME type, as MimeMapping gives it, matches "sql", ignoring case.
    ''' </summary>
    Private Function RexSQLMatchMimeType(fileName As String) As Boolean
        Return System.Text.RegularExpressions.Regex.IsMatch(System.Web.MimeMapping.GetMimeMapping(fileName), "sql", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
    End Function

    ''' <summary>
    ''' Stores the current time for the key in RecentTaskList (the indexer overwrites an older time).
    ''' </summary>
    Private Sub ActualizaTiempos(key As String)
        GlobalVariables.RecentTaskList(key) = DateTime.Now
    End Sub

End Class

''' <summary>
''' ClamAV's signature update (also Service._OnTimerUpdateClamAV): freshclam from the scanner's
''' folder with the freshclam.conf ResetConfClam writes; True when it ends with code 0.
''' </summary>
Friend NotInheritable Class UpdateRunner
    Public Shared Function Invoke() As Boolean
        Dim freshclam As String = Singletons.AppSettings.ClamBinPath & "freshclam.exe"
        Try
            GlobalVariables.LogApp.Log(Logger.TipoMensaje.Informacion, "ClamAV update: " & freshclam, GlobalVariables.LogDebug)
            Using update As Process = Process.Start(New ProcessStartInfo(freshclam, "--config-file=""" & Singletons.AppSettings.ClamConfigPath & ConfigClamConstants.FicheroFreshClam & """") With {.UseShellExecute = False, .CreateNoWindow = True})
                update.WaitForExit()
                GlobalVariables.LogApp.Log(Logger.TipoMensaje.Informacion, "ClamAV update ended with code " & update.ExitCode, GlobalVariables.LogDebug)
                Return update.ExitCode = 0
            End Using
        Catch ex As Exception
            GlobalVariables.LogApp.Log(Logger.TipoMensaje.Error, "ClamAV update failed: " & ex.Message, True)
            Return False
        End Try
    End Function
End Class

''' <summary>
''' Status of a Windows service, as a number.
''' </summary>
Public NotInheritable Class ClamAV
    Public Shared Function GetStatus(serviceName As String) As Integer
        Using controller As New ServiceController(serviceName)
            Return CInt(controller.Status)
        End Using
    End Function
End Class

Namespace Global.Singletons
    Partial Module ScanStatsWriter
        ''' <summary>
        ''' The stats file's lines as read; the loops skip the empty ones.
        ''' </summary>
        Private Function PrepareStatLines(lines As List(Of String)) As List(Of String)
            Return lines
        End Function
    End Module
End Namespace
