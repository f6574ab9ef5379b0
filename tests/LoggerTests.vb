''' <summary>
''' Checks which messages Logger writes to its file and in what form: the level filter (Nivel),
''' forced output, the tab-separated date, level and message line, and the data list that is
''' appended to the line and then emptied. Each test passes its writes to LinesWritten, which points
''' the current directory at a fresh temporary folder so the log file lands there, and then reads
''' back that file's lines.
''' </summary>
Public Class LoggerTests

    ''' <summary>
    ''' Runs the writes with PleskPathLog set, so the log file goes to a fresh current folder, and
    ''' returns the lines of the one file found there (none when nothing was written).
    ''' </summary>
    Private Shared Function LinesWritten(tipo As Logger.TipoLog, writes As Action(Of Logger)) As String()
        ' Saved so the Finally block can restore the process-wide current directory before the
        ' folder is deleted.
        Dim previousDir As String = Directory.GetCurrentDirectory()
        ' The GUID in "N" format (32 hex digits, no dashes) gives each call its own folder, so a
        ' file left by another run is never counted.
        Dim dir As String = Path.Combine(Path.GetTempPath(), "ElriZoLog" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Try
            Directory.SetCurrentDirectory(dir)
            Dim log As New Logger()
            log.PleskPathLog = True
            log.Tipo = tipo
            writes(log)
            ' The whole folder is listed, so the test does not depend on the log file's name, only
            ' on there being at most one file.
            Dim files As String() = Directory.GetFiles(dir)
            ' No file means nothing reached the file output; an empty array lets callers assert on
            ' the count.
            If files.Length = 0 Then Return New String() {}
            Assert.Single(files)
            Return File.ReadAllLines(files(0))
        Finally
            ' This runs even when a write or an assertion throws, so a failing test leaves neither
            ' a changed directory nor the folder behind.
            Directory.SetCurrentDirectory(previousDir)
            Directory.Delete(dir, True)
        End Try
    End Function

    <Fact>
    Public Sub OnlyMessagesAtOrAboveNivelReachTheFile()
        Dim lines As String() = LinesWritten(Logger.TipoLog.FILE,
            Sub(log)
                log.Reg(Logger.TipoMensaje.INFO, "below the default level")
                log.Reg(Logger.TipoMensaje.ALERT, "at the default level")
                ' Nivel is read on each Reg call, so lowering it to DEBUG lets INFO through
                ' afterwards while HIDE still ranks below it.
                log.Nivel = Logger.TipoMensaje.DEBUG
                log.Reg(Logger.TipoMensaje.INFO, "above the lowered level")
                log.Reg(Logger.TipoMensaje.HIDE, "below the lowered level")
            End Sub)
        ' The message is the last tab-separated field, so comparing only that field ignores the
        ' date text.
        Assert.Equal({"at the default level", "above the lowered level"}, lines.Select(Function(l) l.Split(ControlChars.Tab).Last()).ToArray())
    End Sub

    <Fact>
    Public Sub ForceoutputWritesTheFileWhateverNivelAndTipo()
        Dim lines As String() = LinesWritten(Logger.TipoLog.CONSOLE,
            Sub(log)
                ' With CONSOLE, this ERROR message never reaches the file.
                log.Reg(Logger.TipoMensaje.ERROR, "console only")
                ' The third argument True puts even a DEBUG message in the file, despite the
                ' CONSOLE output type.
                log.Reg(Logger.TipoMensaje.DEBUG, "forced", True)
            End Sub)
        Assert.Single(lines)
        Assert.EndsWith(ControlChars.Tab & "forced", lines(0))
    End Sub

    <Fact>
    Public Sub FileLineHoldsDateLevelAndMessageOnePerLine()
        Dim before As Date = Date.Now
        Dim lines As String() = LinesWritten(Logger.TipoLog.FILE,
            Sub(log)
                ' Reg returns the message it was given.
                Assert.Equal("first", log.Reg(Logger.TipoMensaje.ERROR, "first"))
                log.Reg(Logger.TipoMensaje.ALERT, "second")
            End Sub)
        Assert.Equal(2, lines.Length)
        Dim fields As String() = lines(0).Split(ControlChars.Tab)
        Assert.Equal(3, fields.Length)
        ' The second of slack before the start time covers date text that drops fractions of a
        ' second and so can parse slightly earlier than the captured start time.
        Assert.InRange(Date.Parse(fields(0)), before.AddSeconds(-1), Date.Now)
        ' The level is written as the enum member's name, so Enum.Parse recovers ERROR.
        Assert.Equal(Logger.TipoMensaje.ERROR, CType([Enum].Parse(GetType(Logger.TipoMensaje), fields(1)), Logger.TipoMensaje))
        Assert.Equal("first", fields(2))
    End Sub

    <Fact>
    Public Sub DataGoesOnTheFileLineAndTheCallersListIsEmptied()
        Dim data As New List(Of String) From {"alpha", "beta"}
        Dim lines As String() = LinesWritten(Logger.TipoLog.FILE,
            Sub(log) log.Reg(Logger.TipoMensaje.ERROR, "with data", data))
        Assert.Contains("with data", lines(0))
        Assert.Contains("alpha,beta", lines(0))
        ' Reg clears the caller's list after writing it comma-joined, so a caller that needs the
        ' items later must copy them first.
        Assert.Empty(data)
    End Sub

    <Fact>
    Public Sub WhenTheEventLogRunsFirstTheFileGetsTheListAlreadyEmptied()
        Dim data As New List(Of String) From {"alpha"}
        Dim lines As String() = LinesWritten(Logger.TipoLog.BOTH,
            Sub(log) log.Reg(Logger.TipoMensaje.ERROR, "to both", data))
        Assert.Contains("to both", lines(0))
        ' With BOTH, the event-log write runs first and clears the list, so the file line keeps
        ' the message but none of the data.
        Assert.DoesNotContain("alpha", lines(0))
        Assert.Empty(data)
    End Sub

End Class
