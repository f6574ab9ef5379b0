''' <summary>
''' Lines, or the start of lines, that ResetConfClam writes into ClamAV's clamd.conf and
''' freshclam.conf, each named for the directive it writes, and the names of those files.
''' </summary>
Public Class ConfigClamConstants

    ''' <summary>
    ''' GetConfClam skips any line whose trimmed text starts with this character, so commented-out
    ''' directives are never returned.
    ''' </summary>
    Public Const Comment As String = "#"
    ''' <summary>
    ''' Appended straight to AppSettings.ClamConfigPath with no separator added, both when writing
    ''' the file and in the NotifyClamd line.
    ''' </summary>
    Public Const FicheroClamd As String = "clamd.conf"
    Public Const FicheroFreshClam As String = "freshclam.conf"
    ''' <summary>
    ''' Used only when the LogFile setting is empty, appended directly to AppSettings.ClamBinPath.
    ''' </summary>
    Public Const NombreLog As String = "clamd.log"

    ' clamd.conf
    Public Const DatabaseDirectory As String = "DatabaseDirectory "
    ''' <summary>
    ''' The trailing space separates the directive from the path appended after it.
    ''' </summary>
    Public Const TemporaryDirectory As String = "TemporaryDirectory "
    Public Const LogFile As String = "LogFile "
    ''' <summary>
    ''' Same text as LogFile; it is written only on the empty-setting branch.
    ''' </summary>
    Public Const LogFileDefecto As String = "LogFile "
    Public Const LogTime As String = "LogTime yes"
    Public Const LogFileSize As String = "LogFileMaxSize 2M"
    Public Const FixStaleSocket As String = "FixStaleSocket yes"
    Public Const MaxQueue As String = "MaxQueue 100"
    Public Const ReadTimeout As String = "ReadTimeout 120"
    ''' <summary>
    ''' Writes the CommandReadTimeout directive, whatever the constant's name.
    ''' </summary>
    Public Const CommandReadSize As String = "CommandReadTimeout 30"
    Public Const ExitOnOOM As String = "ExitOnOOM yes"
    ''' <summary>
    ''' Chosen with the three lines after it when memory rounds below 4 GiB; for example, 3.4 GiB
    ''' rounds to 3.
    ''' </summary>
    Public Const MaxScanSizeMin As String = "MaxScanSize 100M"
    Public Const MaxFileSizeMin As String = "MaxFileSize 25M"
    Public Const MaxRecursionMin As String = "MaxRecursion 16"
    Public Const MaxFilesMin As String = "MaxFiles 10000"
    Public Const MaxScanSizeMax As String = "MaxScanSize 400M"
    Public Const MaxFileSizeMax As String = "MaxFileSize 100M"
    Public Const StreamMaxLengthMax As String = "StreamMaxLength 100M"
    Public Const TCPSocket As String = "TCPSocket 3310"
    Public Const User As String = "User clamav"
    Public Const LocalAddress As String = "TCPAddr localhost"
    Public Const ScanArchive As String = "ScanArchive yes"
    Public Const CrossFilesystems As String = "CrossFilesystems yes"
    Public Const ScanPE As String = "ScanPE yes"
    Public Const ScanOLE2 As String = "ScanOLE2 yes"
    Public Const ScanHTML As String = "ScanHTML yes"
    Public Const AlertBrokenExecutables As String = "AlertBrokenExecutables yes"
    Public Const AlertOLE2Macros As String = "AlertOLE2Macros yes"
    Public Const HeuristicAlerts As String = "HeuristicAlerts yes"
    Public Const DetectPUA As String = "DetectPUA yes"

    ' freshclam.conf
    Public Const UpdateLogFile As String = "UpdateLogFile freshclam.log"
    Public Const DatabaseMirror As String = "DatabaseMirror database.clamav.net"
    Public Const Checks As String = "Checks 12"
    Public Const ConnectTimeout As String = "ConnectTimeout 30"
    ''' <summary>
    ''' Ends in a space because ResetConfClam appends the full clamd.conf path after it.
    ''' </summary>
    Public Const NotifyClamd As String = "NotifyClamd "

End Class

''' <summary>
''' Keys of the program's own settings, read with PleskExtSetting.
''' </summary>
Public Class ConfigConstants

    ''' <summary>
    ''' Holds no dot, so PleskExtSetting reads it as a top-level item of DataMail.xml.
    ''' </summary>
    Public Const LogFile As String = "LogFile"

End Class
