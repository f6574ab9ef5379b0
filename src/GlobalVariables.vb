''' <summary>
''' Holds process-wide shared state: a logger, debug and setup flags, scan task and stats
''' collections, mail paths, license state, and support-report strings. All fields are Shared and
''' mutable, so any code can read or reassign them. Every initializer runs once, when the class is
''' first accessed.
''' </summary>
Public Class GlobalVariables

    Public Shared LogApp As Logger = New Logger()
    Public Shared LogDebug As Boolean = False
    Public Shared ClamSettingReload As Boolean = False
    Public Shared ClamRefused As Integer = 75000
    Public Shared ClamDays As Integer = 30
    Public Shared is24horas As Boolean = True
    ''' <summary>
    ''' Each task yields a ResultsProcessAsync carrying the exit code, output, error text and an
    ''' extra value.
    ''' </summary>
    Public Shared ScanTaskList As New List(Of Task(Of ResultsProcessAsync))()
    Public Shared RecentTaskList As New Dictionary(Of String, DateTime)() '//  diccionario de tareas que se han ejecutado recientemente
    Public Shared DenyScan As New List(Of String)
    Public Shared ScanStatsDay As New Dictionary(Of String, LoggerStatsClam)
    Public Shared ScanStatsHour As New Dictionary(Of String, LoggerStatsClam)
    Public Shared ServerPerformance As New Performance(False, False)
    Public Shared isPausedByPerformance As Boolean = False
    Public Shared isShowPerformance As Boolean = False
    Public Shared isLoadLicense As Boolean = False
    Public Shared SetupCompleted As Boolean = False
    Public Shared MailScan As Boolean = False
    Public Shared MailFilter As Boolean = False
    Public Shared MailPath As String = String.Empty
    Public Shared MailPathData As String = String.Empty
    Public Shared MailTemp As String = String.Empty
    ''' <summary>
    ''' SmarterMailPath() is evaluated once during shared initialization, so the value stays as
    ''' first computed unless reassigned.
    ''' </summary>
    Public Shared SurgemailRoot As String = SmarterMailPath()
    Public Shared RetryTimeoutLicense As Integer = 0
    Public Shared PleskModuleLicense As Boolean = False
    ''' <summary>
    ''' Both dates start one day before startup, so comparisons with the current time treat them as
    ''' already passed until reassigned.
    ''' </summary>
    Public Shared PleskModuleLicenseReCheck As DateTime = DateTime.Now.AddDays(-1)
    Public Shared PromocionalCodeLicense As Boolean = False
    Public Shared PromocionalCodeExpiredDate As DateTime = DateTime.Now.AddDays(-1)

    '''
    ''' Correo remitente
    '''
    Public Shared MailServer As String = "noreply@mailserver.example"

    '''
    ''' Parametros para generar informe de soporte
    '''
    Public Shared VersionPlesk As String = ""
    Public Shared VersionApp As String = ""
    Public Shared MachineName As String = ""
    Public Shared UserAgent As String = ""
    Public Shared OSVersion As String = ""
    Public Shared Procesor As String = ""
    Public Shared NameServer As String = ""
    Public Shared NetServer As String = ""
    Public Shared MemoryRAM As String = ""

End Class
