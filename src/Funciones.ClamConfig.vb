' Writes the clamd configuration file and its freshclam update file into the Clam config folder,
' and reads single settings back from the clamd file. ResetConfClam creates the database and temp
' folders and raises the shared reload flag. It then builds the clamd text from fixed constants
' plus configured paths, with size limits chosen by installed memory, and writes it. It reuses the
' same builder for the freshclam file, which points NotifyClamd at the clamd file written just
' before. GetConfClam rereads that clamd file and returns the value of the first line whose key
' matches.
Imports Singletons

Partial Public Module Funciones
    ' --- RUTINA PARA GENERAR LOS FICHEROS DE CONFIGURACION DE CLAM
    Public Sub ResetConfClam()
        ' CREAR LAS CARPETAS SI NO EXISTEN
        If Not IO.Directory.Exists(AppSettings.ClamDatabasePath) Then IO.Directory.CreateDirectory(AppSettings.ClamDatabasePath)
        If Not IO.Directory.Exists(AppSettings.ClamTempPath) Then IO.Directory.CreateDirectory(AppSettings.ClamTempPath)
        ' --- CONFIGURACION MODIFICADA
        GlobalVariables.ClamSettingReload = True
        ' An empty Plesk extension log setting selects the default log, a file named NombreLog
        ' inside ClamBinPath, instead of a user-given path.
        Dim LogFile As String = PleskExtSetting(ConfigConstants.LogFile)
        ' --- GENERAR EL FICHERO DE CONFIGURACION
        Dim CfgClam As New Text.StringBuilder
        ' CARPETA DE BASES DE DATOS
        CfgClam.AppendLine(ConfigClamConstants.DatabaseDirectory & AppSettings.ClamDatabasePath)
        ' CARPETA TEMPORAL
        CfgClam.AppendLine(ConfigClamConstants.TemporaryDirectory & AppSettings.ClamTempPath)
        If IsEmpty(LogFile) Then
            CfgClam.AppendLine(ConfigClamConstants.LogFileDefecto & AppSettings.ClamBinPath & ConfigClamConstants.NombreLog)
        Else
            CfgClam.AppendLine(ConfigClamConstants.LogFile & LogFile)
        End If
        CfgClam.AppendLine(ConfigClamConstants.LogTime)
        CfgClam.AppendLine(ConfigClamConstants.LogFileSize)
        CfgClam.AppendLine(ConfigClamConstants.FixStaleSocket)
        CfgClam.AppendLine(ConfigClamConstants.MaxQueue)
        CfgClam.AppendLine(ConfigClamConstants.ReadTimeout)
        CfgClam.AppendLine(ConfigClamConstants.CommandReadSize)
        CfgClam.AppendLine(ConfigClamConstants.ExitOnOOM)
        ' VALORES MAXIMOS SEGUN LA MEMORIA DEL EQUIPO
        If Math.Round(My.Computer.Info.TotalPhysicalMemory / 1073741824, 0) < 4 Then
            CfgClam.AppendLine(ConfigClamConstants.MaxScanSizeMin)
            CfgClam.AppendLine(ConfigClamConstants.MaxFileSizeMin)
            CfgClam.AppendLine(ConfigClamConstants.MaxRecursionMin)
            CfgClam.AppendLine(ConfigClamConstants.MaxFilesMin)
        Else
            CfgClam.AppendLine(ConfigClamConstants.MaxScanSizeMax)
            CfgClam.AppendLine(ConfigClamConstants.MaxFileSizeMax)
            CfgClam.AppendLine(ConfigClamConstants.StreamMaxLengthMax)
        End If
        CfgClam.AppendLine(ConfigClamConstants.TCPSocket)
        CfgClam.AppendLine(ConfigClamConstants.User)
        CfgClam.AppendLine(ConfigClamConstants.LocalAddress)
        CfgClam.AppendLine(ConfigClamConstants.ScanArchive)
        CfgClam.AppendLine(ConfigClamConstants.CrossFilesystems)
        ' SCANNING
        CfgClam.AppendLine(ConfigClamConstants.ScanPE)
        CfgClam.AppendLine(ConfigClamConstants.ScanOLE2)
        CfgClam.AppendLine(ConfigClamConstants.ScanHTML)
        CfgClam.AppendLine(ConfigClamConstants.AlertBrokenExecutables)
        CfgClam.AppendLine(ConfigClamConstants.AlertOLE2Macros)
        CfgClam.AppendLine(ConfigClamConstants.HeuristicAlerts)
        CfgClam.AppendLine(ConfigClamConstants.DetectPUA)
        WriteFileandClose(AppSettings.ClamConfigPath & ConfigClamConstants.FicheroClamd, CfgClam.ToString(), False)
        ' --- GENERAR EL FICHERO DE ACTUALIZACION
        CfgClam.Clear()
        CfgClam.AppendLine(ConfigClamConstants.DatabaseDirectory & AppSettings.ClamDatabasePath)
        CfgClam.AppendLine(ConfigClamConstants.UpdateLogFile)
        CfgClam.AppendLine(ConfigClamConstants.DatabaseMirror)
        CfgClam.AppendLine(ConfigClamConstants.Checks)
        CfgClam.AppendLine(ConfigClamConstants.ConnectTimeout)
        ' NotifyClamd uses the same folder and file name as the clamd write above, so both files
        ' must stay under ClamConfigPath.
        CfgClam.AppendLine(ConfigClamConstants.NotifyClamd & AppSettings.ClamConfigPath & ConfigClamConstants.FicheroClamd)
        WriteFileandClose(AppSettings.ClamConfigPath & ConfigClamConstants.FicheroFreshClam, CfgClam.ToString(), False)
    End Sub
    ' --- RUTINA PARA OBTENER UN VALOR DEL CLAMD.CONF
    Public Function GetConfClam(setting As String) As String
        ' An empty string is returned when the file is missing or empty, or when no line matches.
        GetConfClam = String.Empty
        Dim ClamdConf As String = ReadFileandClose(AppSettings.ClamConfigPath & ConfigClamConstants.FicheroClamd, Nothing)
        If IsEmpty(ClamdConf) Then Return GetConfClam
        ' Lines may end with a carriage return and line feed; the empty parts between are skipped.
        For Each linea As String In ClamdConf.Split(ControlChars.Cr, ControlChars.Lf)
            If Not IsEmpty(linea) Then
                ' Lines whose first non-blank character is the comment marker are skipped, so
                ' commented-out settings never match.
                If Mid(Trim(linea), 1, 1) <> ConfigClamConstants.Comment Then
                    ' Splitting on a single space makes the value only the second token, so a
                    ' value with spaces keeps only its first word.
                    Dim sl() As String = Split(Trim(linea), " "c)
                    ' Keys match case-insensitively, and Exit For makes the first matching line
                    ' win over any later duplicate.
                    If UCase(sl(0)) = UCase(setting) Then
                        GetConfClam = Trim(sl(1))
                        Exit For
                    End If
                End If
            End If
        Next
        ClamdConf = Nothing
    End Function
End Module
