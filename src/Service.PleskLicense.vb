' Decides whether the service may keep running under its module licence and a promotional code,
' and picks an address to report from a network interface's unicast list. CheckPleskLicense
' re-runs the module licence check only when forced or when the stored re-check time has passed.
' It then checks the PLSKSERV promotional code, and when no module licence is held it reads a
' configured code and compares that code's expiry date with the current time. It reads and writes
' shared GlobalVariables state, so results and re-check times carry over from one call to the
' next.
Imports System.Timers
Imports System.IO
Imports System.Net.Sockets
Imports System.Net.NetworkInformation
Imports System.ServiceProcess
Imports System.Configuration.Install
Imports System.Reflection
Imports System.Management
Imports System.Net.Mail
Imports System.IO.Compression
Imports System.Security.Cryptography

Partial Public Class Service
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' Stops the service when the PLSKSERV code check fails, and moves PleskModuleLicenseReCheck
    ''' forward so later calls can skip the licence lookup. Pass forceCheck as True to run the
    ''' lookup regardless of the stored time.
    ''' </summary>
    Private Sub CheckPleskLicense(Optional forceCheck As Boolean = False)
        Dim StepExecution As String = "Checking for plesk module license"
        Dim detailLog As Boolean = False
        If GlobalVariables.LogDebug Then detailLog = True
        Try
            ' Without forceCheck, the module licence result from an earlier call is reused until
            ' the stored re-check time is in the past.
            If forceCheck OrElse GlobalVariables.PleskModuleLicenseReCheck < Now Then
                '////////////////////////////////////
                '//WE MUST RECHECK THE LICENSE
                StepExecution = "We must re-check the license"
                GlobalVariables.PleskModuleLicense = CheckModuleLicense("PLSKMOD")
                StepExecution = "Logging module License value"
                If GlobalVariables.PleskModuleLicense Then
                    ' The 60 minutes are added to the stored time, not to Now. If the stored time
                    ' is 09:00 and it is now 12:00, the new value is 10:00, so the next call
                    ' checks again.
                    GlobalVariables.PleskModuleLicenseReCheck = GlobalVariables.PleskModuleLicenseReCheck.AddMinutes(60)
                End If

                ' While isLoadLicense is set, the result of the licence check is not logged.
                If Not GlobalVariables.isLoadLicense Then
                    If GlobalVariables.PleskModuleLicense Then
                        GlobalVariables.LogApp.AddToLog(Logger.TipoMensaje.MensajeInfo, "License is valid. Code PLSKMOD", detailLog)
                    Else
                        GlobalVariables.LogApp.AddToLog(Logger.TipoMensaje.MensajeError, "License could be out-of-date or incorrect. Code PLSKMOD. Maybe in future this issue can be solved, so we can continue and check again in 15 minutes.", detailLog)
                    End If
                End If
            End If

            If GlobalVariables.PleskModuleLicense Then
                If Not CheckIfPromocionalCodeIsValid("PLSKSERV", String.Format("", Path.GetDirectoryName([Assembly].GetExecutingAssembly().Location))) Then
                    GlobalVariables.LogApp.AddToLog(Logger.TipoMensaje.MensajeError, "The license of this module is not valid. The service will shutdown.")
                    ' Stop is called from inside this method, so the rest of the method, including
                    ' the re-check adjustment at the end, still runs after the call returns.
                    Me.Stop()
                End If
            Else
                If Not CheckIfPromocionalCodeIsValid("PLSKSERV", String.Format("", Path.GetDirectoryName([Assembly].GetExecutingAssembly().Location))) Then
                    GlobalVariables.LogApp.AddToLog(Logger.TipoMensaje.MensajeError, "Promocional code has expired or not. Code PLSKMOD. Maybe in future this issue can be solved, so we can continue and check again in 15 minutes")
                    Me.Stop()
                End If
                StepExecution = "If has license, checking if need update config file"
                ' A non-empty value is treated as a configured promotional code, and the expiry
                ' handling below runs only for it.
                Dim h As String = PleskExtSetting("", Nothing)
                StepExecution = GlobalVariables.LogApp.AddToLog(Logger.TipoMensaje.MensajeInfo, "" & h, detailLog)
                If GlobalVariables.isLoadLicense = True And String.IsNullOrEmpty(h) = True Then
                    GlobalVariables.LogApp.AddToLog(Logger.TipoMensaje.MensajeInfo, "", detailLog)
                End If
                If Not String.IsNullOrEmpty(h) Then
                    StepExecution = GlobalVariables.LogApp.AddToLog(Logger.TipoMensaje.MensajeInfo, "Because promocional code is not activated, we must check for expired date", detailLog)
                    ' The expiry date is compared only when ValidatePromocionalCode accepts the
                    ' trimmed code.
                    If ValidatePromocionalCode(Trim(h)) Then
                        GlobalVariables.LogApp.AddToLog(Logger.TipoMensaje.MensajeInfo, "" & Now.ToString(), detailLog)
                        GlobalVariables.LogApp.AddToLog(Logger.TipoMensaje.MensajeInfo, "" & GlobalVariables.PromocionalCodeExpiredDate.ToString(), detailLog)
                        ' For example, with an expiry of 10:00, a call at 10:00 or later takes
                        ' this branch, and a call at 09:59 takes the Else branch.
                        If Now >= GlobalVariables.PromocionalCodeExpiredDate Then
                            If (GlobalVariables.PleskModuleLicense = True) And (GlobalVariables.isLoadLicense = False) Then
                                GlobalVariables.LogApp.AddToLog(Logger.TipoMensaje.MensajeInfo, "License is valid. Code PLSKMOD", detailLog)
                            End If
                            GlobalVariables.PleskModuleLicense = False
                            GlobalVariables.PromocionalCodeLicense = False
                            ' The check at the end of the method also finds no licence and adds
                            ' another hour, so an expired code moves the re-check time forward by
                            ' 75 minutes in total.
                            GlobalVariables.PleskModuleLicenseReCheck = GlobalVariables.PleskModuleLicenseReCheck.AddMinutes(15)

                            Dim licensePromocionalCodePleskServ = CheckIfPromocionalCodeIsValid("PLSKSERV", String.Format("", Path.GetDirectoryName([Assembly].GetExecutingAssembly().Location)))
                            If Not GlobalVariables.isLoadLicense Then
                                GlobalVariables.LogApp.AddToLog(Logger.TipoMensaje.MensajeError, "STEP: Checking promocional code. Details; " & h, String.Concat({"PLSKMOD exp.date:[" & GlobalVariables.PromocionalCodeExpiredDate.ToShortDateString(), "], ResCheck:[" & GlobalVariables.PleskModuleLicenseReCheck.ToString()}), detailLog)
                            End If
                        Else
                            ' An unexpired code grants the module licence and sets the next
                            ' re-check one hour after the stored time.
                            GlobalVariables.PleskModuleLicense = True
                            GlobalVariables.PromocionalCodeLicense = True
                            GlobalVariables.PleskModuleLicenseReCheck = GlobalVariables.PleskModuleLicenseReCheck.AddHours(1)
                            ' The code is checked again here only when RetryTimeoutLicense is
                            ' below 1.
                            If GlobalVariables.RetryTimeoutLicense < 1 Then
                                CheckIfPromocionalCodeIsValid("PLSKSERV", String.Format("", Path.GetDirectoryName([Assembly].GetExecutingAssembly().Location)))
                            End If
                        End If
                    End If

                    ' Both earlier branches leave the two flags equal, so this runs only when the
                    ' flags still hold this combination from an earlier state. In that case the
                    ' re-check time is set from Now rather than from the stored value.
                    If GlobalVariables.PromocionalCodeLicense = True And GlobalVariables.PleskModuleLicense = False Then
                        GlobalVariables.PleskModuleLicense = True
                        GlobalVariables.PleskModuleLicenseReCheck = DateTime.Now.AddMinutes(60)
                        CheckIfPromocionalCodeIsValid("PLSKSERV", String.Format("", Path.GetDirectoryName([Assembly].GetExecutingAssembly().Location)))
                        GlobalVariables.PromocionalCodeLicense = False
                    End If
                End If
            End If

            ' Any path that ends without a licence adds one hour to the re-check time.
            If Not GlobalVariables.PleskModuleLicense Then
                GlobalVariables.PleskModuleLicenseReCheck = GlobalVariables.PleskModuleLicenseReCheck.AddHours(1)
            End If
        Catch ex As Exception
            ' The exception is logged with StepExecution, which names the last step reached, and
            ' is not rethrown, so the caller keeps running.
            GlobalVariables.LogApp.AddToLog(Logger.TipoMensaje.MensajeError, "Error: " & ex.Message, String.Concat({"Called by function:", "Checking for plesk module license", StepExecution, ex.StackTrace.ToString()}), True)
        End Try
    End Sub

    Private Function GetPreferredIpAddress(u As UnicastIPAddressInformationCollection) As String
        Dim firstIP As String = String.Empty
        Dim ipV4 As String = String.Empty
        Dim tempIP As String = String.Empty
        For Each ip In u
            tempIP = ip.Address.ToString()
            If Not String.IsNullOrWhiteSpace(tempIP) Then
                If String.IsNullOrEmpty(firstIP) Then
                    firstIP = tempIP
                End If
                If ip.Address.AddressFamily = AddressFamily.InterNetwork Then
                    ipV4 = tempIP
                    ' The loop ends at the first IPv4 address. firstIP has already been set on
                    ' that pass or an earlier one, but it is used only when no IPv4 address is
                    ' found.
                    Exit For
                End If
            End If
        Next
        If String.IsNullOrEmpty(ipV4) Then
            Return firstIP
        Else
            Return ipV4
        End If
    End Function
End Class
