' Tallies detections by type into the shared ScanStatsDay and ScanStatsHour dictionaries, and
' later folds those tallies into two stats files on disk. UpdateScanStats only touches memory,
' adding to the counter objects under the current time's keys. FlushHourlyStats and
' FlushDailyStats each read their file, merge or insert one pending entry, and rewrite the file.
' Both flushes rely on the dictionary's first entry being its lowest key, so they rebuild the
' dictionary in sorted order before using First. The hourly flush drops its entry only after a
' write that reports success, while the daily flush resets or removes entries before writing.
Imports ElriZo
Imports System.Globalization
Imports System.IO

Namespace Global.Singletons
    Module ScanStatsWriter

        ''' <summary>
        ''' Each detection is counted once in both dictionaries, under the current time formatted
        ''' with two different patterns from StringTable.
        ''' </summary>
        Public Sub UpdateScanStats(detectionType As String)
            Dim dayKey, hourKey As String
            dayKey = Now.ToString(StringTable.GetString(15179))
            hourKey = Now.ToString(StringTable.GetString(15200))
            ' Counter objects are created on first use, so the lookups that follow never miss a
            ' key.
            If ScanStatsDay.ContainsKey(dayKey) = False Then
                ScanStatsDay.Add(dayKey, New LoggerStatsClam)
            End If
            If ScanStatsHour.ContainsKey(hourKey) = False Then
                ScanStatsHour.Add(hourKey, New LoggerStatsClam)
            End If
            ' A Nothing detectionType throws on ToUpper. The comparisons are against the
            ' upper-cased text, so input that differs only in letter case from an upper-case table
            ' string still matches it.
            Dim tipo As String = detectionType.ToUpper
            If tipo = StringTable.GetString(15233) Then
                ScanStatsDay(dayKey).RootKitFound()
                ScanStatsHour(hourKey).RootKitFound()
            ElseIf tipo = StringTable.GetString(15242) Then
                ScanStatsDay(dayKey).PolicyWarningFound()
                ScanStatsHour(hourKey).PolicyWarningFound()
            ElseIf tipo = StringTable.GetString(15255) OrElse tipo = StringTable.GetString(15266) Then
                ScanStatsDay(dayKey).SpywareFound()
                ScanStatsHour(hourKey).SpywareFound()
            ElseIf tipo = StringTable.GetString(15065) Then
                ScanStatsDay(dayKey).VirusFound()
                ScanStatsHour(hourKey).VirusFound()
            Else
                ' Any value that matches none of the table strings lands here, so every call
                ' increments exactly one counter in each dictionary.
                ScanStatsDay(dayKey).UnknownThreatFound()
                ScanStatsHour(hourKey).UnknownThreatFound()
            End If
        End Sub

        ''' <summary>
        ''' Merges at most one pending entry from ScanStatsHour into the hourly stats file per call,
        ''' and removes that entry from memory only after a successful write.
        ''' </summary>
        Public Sub FlushHourlyStats()
            LogApp.WriteLog(Logger.TipoMensaje.Info, StringTable.GetString(15277))
            Dim scanStats As New List(Of String)
            Dim newStats As New List(Of String)

            Try
                ' Rebuilding from a key-sorted sequence makes First, used throughout below, yield
                ' the lowest key.
                If ScanStatsHour.Count > ResourceBlob.ReadInt32(7520) Then
                    ScanStatsHour = ScanStatsHour.OrderBy(Function(kvp) kvp.Key).ToDictionary(Function(kvp) kvp.Key, Function(kvp) kvp.Value)
                End If

                ' A missing or unreadable file throws here, and the handler at the end logs it;
                ' nothing is removed from memory in that case.
                scanStats = PrepareStatLines(File.ReadAllLines(StringTable.GetString(15318)).ToList)

                ' These starting values are used as written only when the file yields no lines and
                ' no pending hour qualifies.
                Dim Virus As Double = ResourceBlob.ReadDouble(7524)
                Dim ficherosEscaneados As Double = ResourceBlob.ReadDouble(7532)
                Dim VirusBorrados As Double = ResourceBlob.ReadDouble(7540)
                Dim DatoScanneado As Double = ResourceBlob.ReadDouble(7548)
                Dim DatosRead As Double = ResourceBlob.ReadDouble(7556)

                ' With an empty file, one line is built, either from the oldest pending hour
                ' (removed below once written) or for the current hour with the starting values.
                If scanStats.Count = 0 Then
                    If ScanStatsHour.Count > ResourceBlob.ReadInt32(7564) Then
                        Virus = ScanStatsHour(ScanStatsHour.First.Key).ScanStatsVirus
                        ficherosEscaneados = ScanStatsHour(ScanStatsHour.First.Key).ScanStatsFiles
                        VirusBorrados = ScanStatsHour(ScanStatsHour.First.Key).ScanStatsDeleted
                        DatoScanneado = ScanStatsHour(ScanStatsHour.First.Key).ScanStatsScanned
                        DatosRead = ScanStatsHour(ScanStatsHour.First.Key).ScanStatsRead
                        newStats.Add(ScanStatsHour.First.Key & StringTable.GetString(1647) &
                                     Virus.ToString & StringTable.GetString(1647) &
                                     ficherosEscaneados.ToString & StringTable.GetString(1647) &
                                     VirusBorrados.ToString & StringTable.GetString(1647) &
                                     DatoScanneado.ToString & StringTable.GetString(1647) &
                                     DatosRead.ToString)
                    Else
                        ' The fallback line is stamped with the current time in the same pattern
                        ' UpdateScanStats uses for hour keys.
                        newStats.Add(Now.ToString(StringTable.GetString(15200)) & StringTable.GetString(1647) &
                                     Virus.ToString & StringTable.GetString(1647) &
                                     ficherosEscaneados.ToString & StringTable.GetString(1647) &
                                     VirusBorrados.ToString & StringTable.GetString(1647) &
                                     DatoScanneado.ToString & StringTable.GetString(1647) &
                                     DatosRead.ToString)
                    End If
                Else
                    ' TempVal counts the lines that contain the field separator. It picks the line
                    ' where the pending hour is handled and bounds how many lines are kept.
                    Dim TempVal As Double = ResourceBlob.ReadDouble(7664)
                    For Each line As String In scanStats
                        If Not String.IsNullOrEmpty(line) Then
                            ' Lines without the separator are neither counted nor copied, so they
                            ' disappear from the rewritten file.
                            If InStr(ResourceBlob.ReadInt32(7672), line, StringTable.GetString(1647)) <> 0 Then
                                TempVal += ResourceBlob.ReadDouble(7680)
                                ' The pending hour is written only at one particular counted line.
                                ' At every other counted line, the original is copied through
                                ' unchanged.
                                If TempVal = ResourceBlob.ReadDouble(7688) AndAlso ScanStatsHour.Count > ResourceBlob.ReadInt32(7696) Then
                                    ' The split count is capped by a value from ResourceBlob, so
                                    ' any extra separators stay inside the last field.
                                    Dim partes As String() = Split(line, StringTable.GetString(1647), ResourceBlob.ReadInt32(7700))
                                    Dim claveLinea As String = partes(ResourceBlob.ReadInt32(7708)).Trim
                                    Virus = ScanStatsHour(ScanStatsHour.First.Key).ScanStatsVirus
                                    ficherosEscaneados = ScanStatsHour(ScanStatsHour.First.Key).ScanStatsFiles
                                    VirusBorrados = ScanStatsHour(ScanStatsHour.First.Key).ScanStatsDeleted
                                    DatoScanneado = ScanStatsHour(ScanStatsHour.First.Key).ScanStatsScanned
                                    DatosRead = ScanStatsHour(ScanStatsHour.First.Key).ScanStatsRead
                                    ' When the file line has the same key as the oldest pending
                                    ' hour, the file's fields are added to the in-memory totals.
                                    ' For example, 3 in the file plus 2 in memory writes 5. Val
                                    ' yields 0 for text that does not start with a number.
                                    If ScanStatsHour.First.Key = claveLinea Then
                                        Virus += Val(partes(ResourceBlob.ReadInt32(7716)))
                                        ficherosEscaneados += Val(partes(ResourceBlob.ReadInt32(7720)))
                                        VirusBorrados += Val(partes(ResourceBlob.ReadInt32(7724)))
                                        DatoScanneado += Val(partes(ResourceBlob.ReadInt32(7728)))
                                        DatosRead += Val(partes(ResourceBlob.ReadInt32(7732)))
                                        newStats.Add(ScanStatsHour.First.Key & StringTable.GetString(1647) &
                                                     Virus.ToString & StringTable.GetString(1647) &
                                                     ficherosEscaneados.ToString & StringTable.GetString(1647) &
                                                     VirusBorrados.ToString & StringTable.GetString(1647) &
                                                     DatoScanneado.ToString & StringTable.GetString(1647) &
                                                     DatosRead.ToString)
                                        ' The merged line replaces the original, and Continue For
                                        ' also skips the exit check below for this line.
                                        Continue For
                                    End If
                                    ' When the keys differ, the pending hour becomes a new line
                                    ' placed before the original line, which is then kept.
                                    newStats.Add(ScanStatsHour.First.Key & StringTable.GetString(1647) &
                                                 Virus.ToString & StringTable.GetString(1647) &
                                                 ficherosEscaneados.ToString & StringTable.GetString(1647) &
                                                 VirusBorrados.ToString & StringTable.GetString(1647) &
                                                 DatoScanneado.ToString & StringTable.GetString(1647) &
                                                 DatosRead.ToString)
                                    newStats.Add(line)
                                Else
                                    newStats.Add(line)
                                End If
                                ' Once TempVal passes the limit, the loop stops, and any later
                                ' lines are not carried into newStats. The rewritten file
                                ' therefore holds only the lines processed so far.
                                If TempVal > ResourceBlob.ReadDouble(7832) Then
                                    Exit For
                                End If
                            End If
                        End If
                    Next
                End If

                ' written stays False when too few lines were built, which also prevents the
                ' removal below.
                Dim written As Boolean
                If newStats.Count > ResourceBlob.ReadInt32(7840) Then
                    ' The lines are joined with a separator string from StringTable, and the whole
                    ' file is replaced with that text.
                    written = WriteFileandClose(StringTable.GetString(15318), Join(newStats.ToArray, StringTable.GetString(8907)), ResourceBlob.ReadInt32(7844) <> 0)
                    If Not written Then
                        LogApp.WriteLog(Logger.TipoMensaje.Info, StringTable.GetString(15337))
                    End If
                End If

                ' This removal runs only after a successful write, and it drops the oldest entry,
                ' which is the one just written or merged; an unwritten hour stays for the next run.
                If written AndAlso ScanStatsHour.Count > ResourceBlob.ReadInt32(7852) Then
                    ScanStatsHour.Remove(ScanStatsHour.FirstOrDefault.Key)
                End If

            Catch ex As Exception
                ' Any failure, such as a missing file, a short line that makes an index fail, or a
                ' failed write, ends the flush here with only a log entry. The pending hour stays
                ' in memory.
                LogApp.WriteLog(Logger.TipoMensaje.Info, StringTable.GetString(15424) & ex.Message)
            End Try

            ' Only the local lists are cleared here; the shared dictionaries are not affected.
            scanStats.Clear()
            newStats.Clear()

            scanStats = Nothing
            newStats = Nothing
            LogApp.WriteLog(Logger.TipoMensaje.Info, StringTable.GetString(15469))

        End Sub

        ''' <summary>
        ''' Merges in-memory day counters into the daily stats file. When the file has lines, the
        ''' entry for the current day is folded into the matching line or inserted before an
        ''' earlier-dated one. Counters already moved into a line are reset so they are not added
        ''' twice.
        ''' </summary>
        Public Sub FlushDailyStats()
            LogApp.WriteLog(Logger.TipoMensaje.Info, StringTable.GetString(15512))

            Dim newStats As New List(Of String)
            Dim scanStats As New List(Of String)
            Dim diaDiferente As Boolean
            Dim compararFecha As Date
            Dim Virus, ficherosEscaneados, VirusBorrados, DatoScanneado, DatoRead As Double
            Dim TempVal As Double
            Try
                ' The dictionary is put into key order so that First picks the lowest key.
                If ScanStatsDay.Count > ResourceBlob.ReadInt32(7868) Then
                    ScanStatsDay = ScanStatsDay.OrderBy(Function(kvp) kvp.Key).ToDictionary(Function(kvp) kvp.Key, Function(kvp) kvp.Value)
                End If

                ' diaDiferente controls whether an earlier-dated line triggers insertion of a line
                ' for the current day. It is reassigned during the loop.
                diaDiferente = ResourceBlob.ReadInt32(7872) <> 0
                scanStats = PrepareStatLines(File.ReadAllLines(StringTable.GetString(15537)).ToList)

                ' Formatting and then parsing with the day-key pattern and a fixed culture gives a
                ' date that compares consistently with keys and with parsed file dates.
                compararFecha = Date.Parse(Now.ToString(StringTable.GetString(15179)), New CultureInfo(StringTable.GetString(15554)))
                Virus = ResourceBlob.ReadDouble(7876)
                ficherosEscaneados = ResourceBlob.ReadDouble(7884)
                VirusBorrados = ResourceBlob.ReadDouble(7892)
                DatoScanneado = ResourceBlob.ReadDouble(7900)
                DatoRead = ResourceBlob.ReadDouble(7908)

                ' With an empty file, the oldest day's counters are taken and that entry is
                ' removed from memory right away, before any write.
                If scanStats.Count = 0 Then
                    If ScanStatsDay.Count > ResourceBlob.ReadInt32(7916) Then
                        Virus = ScanStatsDay(ScanStatsDay.First.Key).ScanStatsVirus
                        ficherosEscaneados = ScanStatsDay(ScanStatsDay.First.Key).ScanStatsFiles
                        VirusBorrados = ScanStatsDay(ScanStatsDay.First.Key).ScanStatsDeleted
                        DatoScanneado = ScanStatsDay(ScanStatsDay.First.Key).ScanStatsScanned
                        DatoRead = ScanStatsDay(ScanStatsDay.First.Key).ScanStatsRead
                        ScanStatsDay.Remove(ScanStatsDay.First.Key)
                    End If
                    ' The line is labelled with the current date, whichever key the counters came
                    ' from.
                    newStats.Add(Now.ToString(StringTable.GetString(15179)) & StringTable.GetString(1647) &
                                 Virus.ToString & StringTable.GetString(1647) &
                                 ficherosEscaneados.ToString & StringTable.GetString(1647) &
                                 VirusBorrados.ToString & StringTable.GetString(1647) &
                                 DatoScanneado.ToString & StringTable.GetString(1647) &
                                 DatoRead.ToString)
                Else
                    ' TempVal counts separator-containing lines. It is used both to time the
                    ' diaDiferente change and to stop the loop.
                    TempVal = ResourceBlob.ReadDouble(7968)
                    For Each line As String In scanStats
                        If Not String.IsNullOrEmpty(line) Then
                            If InStr(ResourceBlob.ReadInt32(7976), line, StringTable.GetString(1647)) <> 0 Then
                                TempVal += ResourceBlob.ReadDouble(7984)
                                Dim partes As String() = Split(line, StringTable.GetString(1647), ResourceBlob.ReadInt32(7992))
                                ' The first field must parse as a date in the fixed culture. If it
                                ' does not, the exception aborts the whole flush and the file is
                                ' left untouched.
                                Dim fechaLinea As Date = Date.Parse(partes(ResourceBlob.ReadInt32(8000)), New CultureInfo(StringTable.GetString(15554)))
                                ' Both dates are reformatted with the key pattern, so only the
                                ' parts that pattern keeps decide whether they count as the same
                                ' day.
                                If fechaLinea.ToString(StringTable.GetString(15179)) = compararFecha.ToString(StringTable.GetString(15179)) Then
                                    Virus = ResourceBlob.ReadDouble(8008)
                                    ficherosEscaneados = ResourceBlob.ReadDouble(8016)
                                    VirusBorrados = ResourceBlob.ReadDouble(8024)
                                    DatoScanneado = ResourceBlob.ReadDouble(8032)
                                    DatoRead = ResourceBlob.ReadDouble(8040)
                                    If ScanStatsDay.ContainsKey(fechaLinea.ToString(StringTable.GetString(15179))) Then
                                        Virus = ScanStatsDay(fechaLinea.ToString(StringTable.GetString(15179))).ScanStatsVirus
                                        ficherosEscaneados = ScanStatsDay(fechaLinea.ToString(StringTable.GetString(15179))).ScanStatsFiles
                                        VirusBorrados = ScanStatsDay(fechaLinea.ToString(StringTable.GetString(15179))).ScanStatsDeleted
                                        DatoScanneado = ScanStatsDay(fechaLinea.ToString(StringTable.GetString(15179))).ScanStatsScanned
                                        DatoRead = ScanStatsDay(fechaLinea.ToString(StringTable.GetString(15179))).ScanStatsRead
                                        ' Reset keeps these counts from being added again on a
                                        ' later flush, since they are now part of the file line.
                                        ScanStatsDay(fechaLinea.ToString(StringTable.GetString(15179))).Reset()
                                    End If
                                    ' The file's values are added to the in-memory totals. For
                                    ' example, 10 files in the file plus 4 in memory writes 14.
                                    Virus += Val(partes(ResourceBlob.ReadInt32(8048)))
                                    ficherosEscaneados += Val(partes(ResourceBlob.ReadInt32(8052)))
                                    VirusBorrados += Val(partes(ResourceBlob.ReadInt32(8056)))
                                    DatoScanneado += Val(partes(ResourceBlob.ReadInt32(8060)))
                                    DatoRead += Val(partes(ResourceBlob.ReadInt32(8064)))
                                    ' The merged line keeps the original first field text, not a
                                    ' reformatted date.
                                    newStats.Add(partes(ResourceBlob.ReadInt32(8076)) & StringTable.GetString(1647) &
                                                 Virus.ToString & StringTable.GetString(1647) &
                                                 ficherosEscaneados.ToString & StringTable.GetString(1647) &
                                                 VirusBorrados.ToString & StringTable.GetString(1647) &
                                                 DatoScanneado.ToString & StringTable.GetString(1647) &
                                                 DatoRead.ToString)
                                    ' At one particular counted line, the flag is reassigned,
                                    ' which affects how later earlier-dated lines are handled.
                                    If TempVal = ResourceBlob.ReadDouble(8120) Then
                                        diaDiferente = ResourceBlob.ReadInt32(8128) <> 0
                                    End If
                                ElseIf Date.Compare(fechaLinea, compararFecha) < ResourceBlob.ReadInt32(8132) Then
                                    If Not diaDiferente Then
                                        Virus = ResourceBlob.ReadDouble(8136)
                                        ficherosEscaneados = ResourceBlob.ReadDouble(8144)
                                        VirusBorrados = ResourceBlob.ReadDouble(8152)
                                        DatoScanneado = ResourceBlob.ReadDouble(8160)
                                        DatoRead = ResourceBlob.ReadDouble(8168)
                                        ' The in-memory counters for the current day, if present,
                                        ' are written as a new line before this file line, and
                                        ' then reset.
                                        If ScanStatsDay.ContainsKey(compararFecha.ToString(StringTable.GetString(15179))) Then
                                            Virus = ScanStatsDay(compararFecha.ToString(StringTable.GetString(15179))).ScanStatsVirus
                                            ficherosEscaneados = ScanStatsDay(compararFecha.ToString(StringTable.GetString(15179))).ScanStatsFiles
                                            VirusBorrados = ScanStatsDay(compararFecha.ToString(StringTable.GetString(15179))).ScanStatsDeleted
                                            DatoScanneado = ScanStatsDay(compararFecha.ToString(StringTable.GetString(15179))).ScanStatsScanned
                                            DatoRead = ScanStatsDay(compararFecha.ToString(StringTable.GetString(15179))).ScanStatsRead
                                            ScanStatsDay(compararFecha.ToString(StringTable.GetString(15179))).Reset()
                                        End If
                                        newStats.Add(compararFecha.ToString(StringTable.GetString(15179)) & StringTable.GetString(1647) &
                                                     Virus.ToString & StringTable.GetString(1647) &
                                                     ficherosEscaneados.ToString & StringTable.GetString(1647) &
                                                     VirusBorrados.ToString & StringTable.GetString(1647) &
                                                     DatoScanneado.ToString & StringTable.GetString(1647) &
                                                     DatoRead.ToString)
                                    End If
                                    ' The flag is reassigned after every line in this branch,
                                    ' which decides whether a later earlier-dated line repeats the
                                    ' insertion.
                                    diaDiferente = ResourceBlob.ReadInt32(8224) <> 0
                                    newStats.Add(line)
                                Else
                                    newStats.Add(line)
                                End If
                                ' Lines after the limit are dropped from the rewritten file.
                                If TempVal > ResourceBlob.ReadDouble(8228) Then
                                    Exit For
                                End If
                            End If
                        End If
                    Next
                End If

                If newStats.Count > ResourceBlob.ReadInt32(8236) Then
                    ' The write result is not examined here, and nothing is removed afterward,
                    ' because day counters were already reset or removed above.
                    WriteFileandClose(StringTable.GetString(15537), Join(newStats.ToArray, StringTable.GetString(8907)), ResourceBlob.ReadInt32(8240) <> 0)
                End If
            Catch ex As Exception
                ' Any failure is only logged. Counters that were reset before the failure keep
                ' their reset state.
                LogApp.WriteLog(Logger.TipoMensaje.Info, StringTable.GetString(15565) & ex.Message)
            End Try

            scanStats.Clear()
            newStats.Clear()

            scanStats = Nothing
            newStats = Nothing

        End Sub

    End Module
End Namespace
