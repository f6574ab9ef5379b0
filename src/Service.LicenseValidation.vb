Imports System.Linq
Imports System.Web
Imports System.Security.Cryptography
Imports System.Management
Imports System.Configuration.Install
Imports Microsoft.Win32
Imports System.ServiceProcess
Imports System.Threading
Imports System.DirectoryServices
Imports System.Web.Script.Serialization
Imports System.IO.Compression

Partial Public Class Service
    Inherits System.ServiceProcess.ServiceBase
    ''' <summary>
    ''' Returns True when the licence server accepts the activation, or when the failure is a
    ''' timeout-like one and fewer than 60 such failures have been counted. In that tolerated case
    ''' the previous expiry date is restored.
    ''' </summary>
    Private Function ValidateLicense(ByVal newserial As String, ByVal licstatus As String) As Boolean
        ValidateLicense = False
        Dim expirationdate As DateTime = GlobalVariables.PromocionalCodeExpiredDate
        ' The expiry is set to 30 days from now before any check. The early exit on an empty
        ' status, and any False result without a tolerated retry, leave it at that value.
        GlobalVariables.PromocionalCodeExpiredDate = DateTime.Now.AddDays(30)
        Try

            ' A null or empty status returns False without contacting the server.
            If String.IsNullOrEmpty(licstatus) Then
                Exit Function
            End If
            GlobalVariables.LogApp.Log(Logger.TipoMensaje.Debug, "Retrieving licensse info for serial " & licstatus, GlobalVariables.LogDebug)

            ' The machine value is lower-cased here, so a null newserial throws and is handled by
            ' the outer Catch as a retryable failure.
            Dim http = New HttpManager(ParametrosSistema.Item("ServidorLicencias") & "/service/license/activate/?status=" & licstatus & "&machine=" & newserial.ToLower())
            Try
                http.UserAgent = GlobalVariables.UserAgent

                http.AddRequestHeader("machine", GlobalVariables.MachineName)
                http.AddRequestHeader("plesk", GlobalVariables.VersionPlesk)
                http.AddRequestHeader("version", GlobalVariables.VersionApp)

                http.AddRequestHeader("product", Environment.GetEnvironmentVariable("FLEXCLAM_PRODUCT"))


                http.AddRequestHeader("server", " " & Environment.GetEnvironmentVariable("FLEXCLAM_SERVER"))


                http.AddRequestHeader("type", Environment.GetEnvironmentVariable("FLEXCLAM_LICENSE_TYPE"))

                http.Method = HttpManager.RequestMethod.Post
                http.Body = ""

                If http.StatusCode = 200 Then

                    ValidateLicense = True
                    Dim json = http.Response
                    GlobalVariables.LogApp.Log(Logger.TipoMensaje.Info, "The activatation has a 200 HTTP Ok and contents data: " & json.Trim())

                    Dim src = New JavaScriptSerializer().Deserialize(Of Object)(json)
                    GlobalVariables.LogApp.Log(Logger.TipoMensaje.Debug, "The activatation has data: " & src.ToString())
                    ' An empty string keeps the True result with the 30-day expiry. A JSON value
                    ' that is not a string makes CStr throw into the outer Catch.
                    If Not String.IsNullOrEmpty(CStr(src)) Then

                        ' Only the first eight characters after removing hyphens are tested, so a
                        ' yyyy-MM-dd reply passes as eight digits and becomes the last second of
                        ' that day. Any other text returns False.
                        If IsNumeric(Left(CStr(src.Replace("-", "")), 8)) Then
                            GlobalVariables.PromocionalCodeExpiredDate = CDate(src & ChrW(32) & "23:59:59")
                            GlobalVariables.LogApp.Log(Logger.TipoMensaje.Debug, "Setting codepromo to: " & GlobalVariables.PromocionalCodeExpiredDate.ToString())
                        Else
                            ValidateLicense = False
                        End If
                    End If

                Else
                    Dim msg As String = "License server returned HTTP " & http.StatusCode.ToString() & " - " & http.StatusDescription
                    GlobalVariables.LogApp.LogMultiline(Logger.TipoMensaje.Warning, msg, {"License activation request failed", " ", http.StatusCode.ToString(), http.StatusDescription, http.ErrorMessage}.ToList(), True)
                    ' Timeout text in the lowered description, or status 408, 502, 503 or 504,
                    ' counts as retryable. Every other failure returns False.
                    If InStr(1, http.StatusDescription.ToLower(), "timeout", CompareMethod.Binary) > 0 OrElse (http.StatusCode = 408 OrElse http.StatusCode = 502 OrElse (http.StatusCode = 503 OrElse http.StatusCode = 504)) Then
                        GlobalVariables.RetryTimeoutLicense += 1
                        ' If the shared counter is 59 before this call, it becomes 60 here and the
                        ' failure is no longer tolerated.
                        If GlobalVariables.RetryTimeoutLicense < 60 Then
                            GlobalVariables.PromocionalCodeExpiredDate = expirationdate
                            ValidateLicense = True
                        End If
                    End If
                End If

            Finally
                ' http is assigned before this Try, so it is closed on every path, including
                ' errors thrown inside the inner block.
                If http IsNot Nothing Then
                    http.Close()
                End If
            End Try
        Catch ex As Exception
            ' Any exception, including one raised while building the request, counts toward the
            ' same limit of 60 as timeout responses.
            GlobalVariables.RetryTimeoutLicense += 1
            If GlobalVariables.RetryTimeoutLicense < 60 Then
                GlobalVariables.PromocionalCodeExpiredDate = expirationdate
                ValidateLicense = True
            End If
            GlobalVariables.LogApp.Log(Logger.TipoMensaje.Warning, "Cannot retrieve/validate the license info: " & ex.Message, GlobalVariables.LogDebug)
        End Try

    End Function
    Private Sub OnUnhandledException(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)
        ' The full exception text is logged with the forced flag set, whatever the debug setting.
        GlobalVariables.LogApp.Log(Logger.TipoMensaje.TechInfo, CStr("Service Has caused unrecoverable error Details:" & vbCrLf & e.ExceptionObject.ToString()), True)
    End Sub
End Class
