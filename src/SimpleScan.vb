' Runs an external scanner executable on one file or on the files found under a folder, one
' process per file, and collects the infected files it reports. Execute checks the path and the
' scanner status, builds the file list, starts each process and hands its standard output to
' ParseResult. ParseResult updates the shared _ScanTime counter, the _VirusFound dictionary and
' the _HasVirus flag, and writes progress either to the console or through WriteReport to the
' output file. The output format string chooses one of three branches throughout, each matched
' against a StringTable entry. Results must be read through the properties before Dispose, which
' empties and releases the dictionary.
Imports System.IO
Imports System.Reflection
Imports Singletons

''' <summary>
''' Makes VirusFoundFile the default member, so an instance indexed as scan(i) reads the path of the
''' i-th recorded infection.
''' </summary>
<DefaultMember("VirusFoundFile")>
Public Class SimpleScan
    Implements IDisposable

    Private _CheckPath As String = String.Empty
    Private _OutputFile As String = String.Empty
    Private _OutputFormat As String = String.Empty
    Private _StatusSystem As String = String.Empty
    ''' <summary>
    ''' Starts from an integer flag in the resource blob, where nonzero means True; while False,
    ''' Execute may add a delete option to each scanner command.
    ''' </summary>
    Private _PreventDelete As Boolean = ResourceBlob.ReadInt32(20252) <> 0
    ''' <summary>
    ''' Set by ParseResult when an output line matches the infected case, and again by Execute after
    ''' the loop when the dictionary count passes a blob threshold.
    ''' </summary>
    Private _HasVirus As Boolean = ResourceBlob.ReadInt32(20256) <> 0
    ''' <summary>
    ''' Grows by a fixed blob amount on every ParseResult call, so it tracks how many results have
    ''' been parsed rather than any measured duration. It is compared with the file count to decide
    ''' whether a separator follows an entry.
    ''' </summary>
    Private _ScanTime As Double = ResourceBlob.ReadDouble(20260)
    ''' <summary>
    ''' Maps the trimmed path part of a scanner line to the virus name, so a path reported twice
    ''' keeps only its last name. The index properties rely on its enumeration order.
    ''' </summary>
    Private _VirusFound As Dictionary(Of String, String) = New Dictionary(Of String, String)()
    ''' <summary>
    ''' Holds the text GetVirusFoundList last built; it is embedded in every report that ParseResult
    ''' and Execute write to the output file.
    ''' </summary>
    Private _VirusFoundCommand As String = ""
    Private disposedValue As Boolean
    Private ProcessOnRun As Boolean = ResourceBlob.ReadInt32(20268) <> 0

    ''' <summary>
    ''' An empty Log means all output goes to the console. StatusSystem is stored as text, and
    ''' Execute converts it back with CDbl to compare it with blob values, so any Integer passed
    ''' here round-trips.
    ''' </summary>
    Public Sub New(CheckPath As String, Optional Log As String = "", Optional OutputFormat As String = "cmd", Optional StatusSystem As Integer = -1)
        _OutputFormat = OutputFormat
        _OutputFile = Log
        _CheckPath = CheckPath
        _StatusSystem = CStr(StatusSystem)
    End Sub

    Public Property PreventDelete As Boolean
        Get
            Return _PreventDelete
        End Get
        Set(value As Boolean)
            _PreventDelete = value
        End Set
    End Property

    Public ReadOnly Property HasVirus As Boolean
        Get
            Return _HasVirus
        End Get
    End Property

    ''' <summary>
    ''' Returns a blob value instead of the dictionary size while _HasVirus is False, even when
    ''' entries exist.
    ''' </summary>
    Public ReadOnly Property VirusFoundCount As Integer
        Get
            If _HasVirus Then
                Return _VirusFound.Keys.Count
            End If
            Return ResourceBlob.ReadInt32(18908)
        End Get
    End Property

    ''' <summary>
    ''' Enumerable.ElementAt walks the dictionary keys, so an index outside 0 to Count minus 1
    ''' throws ArgumentOutOfRangeException. The result is empty whenever _HasVirus is False.
    ''' </summary>
    Public ReadOnly Property VirusFoundFile(Optional index As Integer = 0) As String
        Get
            If _HasVirus Then
                Return _VirusFound.Keys.ElementAt(index)
            End If
            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' A Dictionary enumerates Keys and Values in matching order, so the same index here and in
    ''' VirusFoundFile gives the name and the path of one entry.
    ''' </summary>
    Public ReadOnly Property VirusFoundName(Optional index As Integer = 0) As String
        Get
            If _HasVirus Then
                Return _VirusFound.Values.ElementAt(index)
            End If
            Return String.Empty
        End Get
    End Property

    ''' <summary>
    ''' Returns an integer status code. Each early exit writes a message in the chosen format and
    ''' returns without scanning; a completed scan returns one of two blob codes depending on
    ''' whether anything was recorded.
    ''' </summary>
    Public Function Execute(Optional debugscan As Boolean = False) As Integer
        ' The ClamTempPath folder is created if it is set and missing. CreateDirectory also creates
        ' any missing parent folders.
        If Not String.IsNullOrEmpty(AppSettings.ClamTempPath) Then
            If Not Directory.Exists(AppSettings.ClamTempPath) Then
                Directory.CreateDirectory(AppSettings.ClamTempPath)
            End If
        End If
        ' With no path to check, only a message is produced. In the first file format, a message
        ' goes to the file when one is set and a different message goes to standard error
        ' otherwise.
        If String.IsNullOrEmpty(_CheckPath) Then
            Select Case _OutputFormat
                Case StringTable.GetString(10753)
                    Console.Error.WriteLine(StringTable.GetString(39094))
                Case StringTable.GetString(35877)
                    If Not String.IsNullOrEmpty(_OutputFile) Then
                        WriteFileandClose(_OutputFile, StringTable.GetString(45496), ResourceBlob.ReadInt32(18924) <> 0)
                    Else
                        Console.Error.WriteLine(StringTable.GetString(45776))
                    End If
                Case StringTable.GetString(35908)
                    If Not String.IsNullOrEmpty(_OutputFile) Then
                        WriteFileandClose(_OutputFile, StringTable.GetString(46060), ResourceBlob.ReadInt32(18928) <> 0)
                    Else
                        Console.Error.WriteLine(StringTable.GetString(46060))
                    End If
            End Select
            Return ResourceBlob.ReadInt32(18932)
        Else
            ' The folder from GetPathTempLog must exist before any scan output is produced.
            If Not Directory.Exists(GetPathTempLog()) Then
                Directory.CreateDirectory(GetPathTempLog())
            End If
            ' When the stored status equals the blob value, the caller's value is replaced by a
            ' live query through ClamAV.GetStatus before the status checks below.
            If CDbl(_StatusSystem) = ResourceBlob.ReadDouble(18936) Then
                _StatusSystem = CStr(ClamAV.GetStatus(StringTable.GetString(1667)))
            End If
            If debugscan Then
                GlobalVariables.LogApp.Write(StringTable.GetString(16412), StringTable.GetString(46258), Nothing)
            End If
            ' Two status values count as unusable. For these the scan is skipped and the status
            ' itself is returned as the exit code.
            If CDbl(_StatusSystem) = ResourceBlob.ReadDouble(18944) OrElse CDbl(_StatusSystem) = ResourceBlob.ReadDouble(18952) Then
                Select Case _OutputFormat
                    Case StringTable.GetString(10753)
                        Console.Error.WriteLine(StringTable.GetString(46283))
                    Case StringTable.GetString(35877)
                        If Not String.IsNullOrEmpty(_OutputFile) Then
                            WriteFileandClose(_OutputFile, StringTable.GetString(46376), ResourceBlob.ReadInt32(18972) <> 0)
                        Else
                            Console.Error.WriteLine(StringTable.GetString(46376))
                        End If
                    Case StringTable.GetString(35908)
                        If Not String.IsNullOrEmpty(_OutputFile) Then
                            WriteFileandClose(_OutputFile, StringTable.GetString(46710), ResourceBlob.ReadInt32(18976) <> 0)
                        Else
                            Console.Error.WriteLine(StringTable.GetString(46710))
                        End If
                End Select
                Return CInt(_StatusSystem)
            ElseIf If(File.Exists(_CheckPath), 1, 0) = ResourceBlob.ReadInt32(18980) And If(Directory.Exists(_CheckPath), 1, 0) = ResourceBlob.ReadInt32(18984) Then
                Select Case _OutputFormat
                    Case StringTable.GetString(10753)
                        Console.Error.WriteLine(StringTable.GetString(46958))
                    Case StringTable.GetString(35877)
                        If Not String.IsNullOrEmpty(_OutputFile) Then
                            WriteFileandClose(_OutputFile, StringTable.GetString(47025), ResourceBlob.ReadInt32(19000) <> 0)
                        Else
                            Console.Error.WriteLine(StringTable.GetString(47025))
                        End If
                    Case StringTable.GetString(35908)
                        If Not String.IsNullOrEmpty(_OutputFile) Then
                            WriteFileandClose(_OutputFile, StringTable.GetString(47333), ResourceBlob.ReadInt32(19004) <> 0)
                        Else
                            Console.Error.WriteLine(StringTable.GetString(47333))
                        End If
                End Select
                Return ResourceBlob.ReadInt32(19008)
            Else
                ' The directory test masks the attribute bits with a blob mask and compares the
                ' result with a blob value. File.GetAttributes throws if the path has vanished
                ' since the existence checks.
                Dim isDirectory As Boolean = (CInt(File.GetAttributes(_CheckPath)) And ResourceBlob.ReadInt32(19012)) = ResourceBlob.ReadInt32(19016)
                If _OutputFormat = StringTable.GetString(10753) Then
                    If isDirectory Then
                        Console.WriteLine(StringTable.GetString(47555) & _CheckPath)
                    Else
                        Console.WriteLine(StringTable.GetString(19577) & _CheckPath)
                    End If
                End If
                If debugscan Then
                    GlobalVariables.LogApp.Write(StringTable.GetString(16412), StringTable.GetString(47590) & isDirectory.ToString(), Nothing)
                End If
                ' The default filter is swapped for a mail-server specific one when that server is
                ' installed and the path contains its post office folder, found with InStr using a
                ' blob start position and compare mode.
                Dim filter As String = StringTable.GetString(18299)
                Dim txtFiles As List(Of String) = New List(Of String)()
                If isDirectory Then
                    If IsMEInstalled(ResourceBlob.ReadInt32(19024) <> 0) AndAlso InStr(ResourceBlob.ReadInt32(19028), _CheckPath, GetMailEnablePostOffices(), CType(ResourceBlob.ReadInt32(19032), CompareMethod)) > ResourceBlob.ReadInt32(19036) Then
                        filter = StringTable.GetString(47607)
                    ElseIf CBool(IsSMInstalled(ResourceBlob.ReadInt32(19040) <> 0)) AndAlso InStr(ResourceBlob.ReadInt32(19044), _CheckPath, GetSmarterMailPostOffices(), CType(ResourceBlob.ReadInt32(19048), CompareMethod)) > ResourceBlob.ReadInt32(19052) Then
                        filter = StringTable.GetString(47630)
                    End If
                    ' Each pattern is searched on its own and the results are appended, so a file
                    ' matching two patterns appears twice and is scanned twice.
                    Dim patterns As String() = filter.Split(ChrW(ResourceBlob.ReadInt32(19068)))
                    For Each pattern As String In patterns
                        txtFiles.AddRange(Directory.GetFiles(_CheckPath, pattern, CType(ResourceBlob.ReadInt32(19076), SearchOption)))
                    Next
                Else
                    ' A single file is scanned as a one-item list, so the loop below serves both
                    ' cases.
                    txtFiles.Add(_CheckPath)
                End If
                If debugscan Then
                    GlobalVariables.LogApp.Write(StringTable.GetString(16412), StringTable.GetString(47683) & _CheckPath, Nothing)
                End If
                If debugscan Then
                    GlobalVariables.LogApp.Write(StringTable.GetString(16412), StringTable.GetString(47706) & filter, Nothing)
                End If
                If debugscan Then
                    GlobalVariables.LogApp.Write(StringTable.GetString(16412), txtFiles.Count.ToString(), Nothing)
                End If
                ' The header is written only when an output file is set. At this point _ScanTime
                ' and _VirusFound.Count still hold their initial values. If WriteFileandClose
                ' returns False, an error goes to standard error and a blob code is returned
                ' before any process starts.
                If Not String.IsNullOrEmpty(_OutputFile) Then
                    Select Case _OutputFormat
                        Case StringTable.GetString(10753)
                            If isDirectory Then
                                Console.WriteLine(StringTable.GetString(47739) & CStr(txtFiles.Count))
                            End If
                        Case StringTable.GetString(35877)
                            If Not WriteFileandClose(_OutputFile, StringTable.GetString(47774) & CStr(txtFiles.Count) & StringTable.GetString(47847) & CStr(_ScanTime) & StringTable.GetString(47880) & CStr(_VirusFound.Count) & StringTable.GetString(47913), ResourceBlob.ReadInt32(19128) <> 0) Then
                                Console.Error.WriteLine(StringTable.GetString(48000))
                                Return ResourceBlob.ReadInt32(19132)
                            End If
                        Case StringTable.GetString(35908)
                            If Not WriteFileandClose(_OutputFile, StringTable.GetString(48063) & CStr(txtFiles.Count) & StringTable.GetString(48118) & CStr(_ScanTime) & StringTable.GetString(48141) & CStr(_VirusFound.Count) & StringTable.GetString(48160), ResourceBlob.ReadInt32(19168) <> 0) Then
                                Console.Error.WriteLine(StringTable.GetString(48000))
                                Return ResourceBlob.ReadInt32(19172)
                            End If
                    End Select
                End If
                ' The scanner executable path is AppSettings.ClamBinPath with a fixed string
                ' appended.
                Dim exePath As String = AppSettings.ClamBinPath & StringTable.GetString(12799)
                ' The base arguments end with a blob character. Any delete option goes between
                ' them and the quoted path.
                Dim baseArguments As String = StringTable.GetString(27152) & Chr(ResourceBlob.ReadInt32(19176))
                ' Without an output file, the two file formats print their opening text to the
                ' console before the first result.
                If String.IsNullOrEmpty(_OutputFile) Then
                    Select Case _OutputFormat
                        Case StringTable.GetString(35877)
                            Console.Write(StringTable.GetString(48209))
                        Case StringTable.GetString(35908)
                            Console.Write(StringTable.GetString(48226))
                    End Select
                End If
                ' Both settings fall back to the same StringTable default when empty. Only the
                ' value equal to a second StringTable entry enables the delete option below.
                Dim optionInFolder As String = PleskExtSetting(StringTable.GetString(12764), Nothing)
                If String.IsNullOrEmpty(optionInFolder) Then
                    optionInFolder = StringTable.GetString(12702)
                End If
                Dim optionOther As String = PleskExtSetting(StringTable.GetString(12667), Nothing)
                If String.IsNullOrEmpty(optionOther) Then
                    optionOther = StringTable.GetString(12702)
                End If
                ' Lower-cased paths that contain one marker substring and one of three others, and
                ' that have a listed extension, are not scanned. Instead, a synthetic line made of
                ' the path plus a fixed suffix goes to ParseResult, so they are reported through
                ' the same parsing as real output.
                For Each filePath As String In txtFiles
                    If InStr(ResourceBlob.ReadInt32(19188), filePath.ToLower(), StringTable.GetString(48251), CType(ResourceBlob.ReadInt32(19192), CompareMethod)) > ResourceBlob.ReadInt32(19196) Then
                        If InStr(ResourceBlob.ReadInt32(19200), filePath.ToLower(), StringTable.GetString(48284), CType(ResourceBlob.ReadInt32(19204), CompareMethod)) > ResourceBlob.ReadInt32(19208) OrElse (InStr(ResourceBlob.ReadInt32(19212), filePath.ToLower(), StringTable.GetString(48301), CType(ResourceBlob.ReadInt32(19216), CompareMethod)) > ResourceBlob.ReadInt32(19220) OrElse InStr(ResourceBlob.ReadInt32(19224), filePath.ToLower(), StringTable.GetString(48314), CType(ResourceBlob.ReadInt32(19228), CompareMethod)) > ResourceBlob.ReadInt32(19232)) Then
                            Dim extension As String = Path.GetExtension(filePath).ToLower()
                            Select Case extension
                                Case StringTable.GetString(33838), StringTable.GetString(48349), StringTable.GetString(15026), StringTable.GetString(18620), StringTable.GetString(18673), StringTable.GetString(32052), StringTable.GetString(18693), StringTable.GetString(48358), StringTable.GetString(48367), StringTable.GetString(48384)
                                    ParseResult(filePath & StringTable.GetString(48391), CStr(txtFiles.Count))
                                    Continue For
                            End Select
                        End If
                    End If
                    If debugscan Then
                        ' The logged command is built from the blob separator character and omits
                        ' deleteOption, so it can differ from the arguments actually passed.
                        GlobalVariables.LogApp.Write(StringTable.GetString(16412), filePath, New List(Of String) From {exePath & Chr(ResourceBlob.ReadInt32(19348)) & baseArguments & StringTable.GetString(10573) & filePath & StringTable.GetString(10573)})
                    End If
                    Dim deleteOption As String = String.Empty
                    ' A delete option is added only when PreventDelete is False. Which setting
                    ' applies depends on whether the lower-cased path contains the lower-cased
                    ' temporary folder (Path.GetTempPath).
                    If Not _PreventDelete Then
                        If InStr(ResourceBlob.ReadInt32(19368), filePath.ToLower(), Path.GetTempPath().ToLower(), CType(ResourceBlob.ReadInt32(19372), CompareMethod)) > ResourceBlob.ReadInt32(19376) Then
                            If optionInFolder = StringTable.GetString(27227) Then
                                deleteOption = Chr(ResourceBlob.ReadInt32(19384)) & StringTable.GetString(48400) & Chr(ResourceBlob.ReadInt32(19388))
                            End If
                        ElseIf optionOther = StringTable.GetString(27227) Then
                            deleteOption = Chr(ResourceBlob.ReadInt32(19396)) & StringTable.GetString(48400) & Chr(ResourceBlob.ReadInt32(19400))
                        End If
                    End If
                    ' The redirect and window flags come from the blob. Standard output is read
                    ' only after the process exits, and it is parsed once per file.
                    Dim startInfo As ProcessStartInfo = New ProcessStartInfo()
                    startInfo.FileName = exePath
                    startInfo.Arguments = baseArguments & deleteOption & StringTable.GetString(10573) & filePath & StringTable.GetString(10573)
                    startInfo.UseShellExecute = ResourceBlob.ReadInt32(19428) <> 0
                    startInfo.CreateNoWindow = ResourceBlob.ReadInt32(19432) <> 0
                    startInfo.RedirectStandardOutput = ResourceBlob.ReadInt32(19436) <> 0
                    startInfo.RedirectStandardError = ResourceBlob.ReadInt32(19440) <> 0
                    startInfo.RedirectStandardInput = ResourceBlob.ReadInt32(19444) <> 0
                    Dim scanProcess As Process = New Process()
                    scanProcess.StartInfo = startInfo
                    scanProcess.Start()
                    scanProcess.WaitForExit()
                    ParseResult(scanProcess.StandardOutput.ReadToEnd(), CStr(txtFiles.Count))
                    ' Deleting the output file during a scan stops the loop after the current
                    ' file; ParseResult also stops writing once that file is gone.
                    If Not String.IsNullOrEmpty(_OutputFile) Then
                        If Not File.Exists(_OutputFile) Then
                            Exit For
                        End If
                    End If
                    scanProcess.Dispose()
                    scanProcess = Nothing
                    startInfo = Nothing
                Next
                txtFiles.Clear()
                txtFiles = Nothing
                If debugscan Then
                    GlobalVariables.LogApp.Write(StringTable.GetString(16412), StringTable.GetString(40338), Nothing)
                End If
                ' The final summary is written per format. The console format lists entries only
                ' when the counter exceeds a blob value. CallByName reads each KeyValuePair
                ' property by a name taken from the string table. The file formats get one more
                ' WriteReport carrying the totals and _VirusFoundCommand.
                Select Case _OutputFormat
                    Case StringTable.GetString(10753)
                        Console.WriteLine(StringTable.GetString(48417))
                        Console.WriteLine(StringTable.GetString(48468) & CStr(_ScanTime))
                        Console.WriteLine(StringTable.GetString(22450) & CStr(_VirusFound.Count))
                        If _ScanTime > ResourceBlob.ReadDouble(19460) Then
                            For Each item As Object In _VirusFound
                                Console.WriteLine(CallByName(item, StringTable.GetString(13702), CallType.Get) & StringTable.GetString(1647) & CallByName(item, StringTable.GetString(13695), CallType.Get))
                            Next
                        End If
                    Case StringTable.GetString(35877)
                        If String.IsNullOrEmpty(_OutputFile) Then
                            Console.Write(StringTable.GetString(37578))
                        Else
                            WriteReport(_OutputFile, StringTable.GetString(48487) & CStr(_ScanTime) & StringTable.GetString(47880) & CStr(_VirusFound.Count) & StringTable.GetString(48576) & _VirusFoundCommand & StringTable.GetString(48627))
                        End If
                    Case StringTable.GetString(35908)
                        If String.IsNullOrEmpty(_OutputFile) Then
                            Console.Write(StringTable.GetString(44007))
                        Else
                            WriteReport(_OutputFile, StringTable.GetString(48668) & CStr(_ScanTime) & StringTable.GetString(48751) & CStr(_VirusFound.Count) & StringTable.GetString(48772) & _VirusFoundCommand & StringTable.GetString(44007))
                        End If
                End Select
                ' ParseResult may already have set _HasVirus; this sets it again from the count
                ' alone.
                If _VirusFound.Count > ResourceBlob.ReadInt32(19540) Then
                    _HasVirus = ResourceBlob.ReadInt32(19544) <> 0
                End If
                ' The return code depends only on whether any infection was recorded, not on how
                ' many.
                If _VirusFound.Count = 0 Then
                    Return ResourceBlob.ReadInt32(19548)
                Else
                    Return ResourceBlob.ReadInt32(19552)
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Called once per scanned file with the raw scanner output and the total file count as text.
    ''' The counter is raised first, so the comparison with fileCount already includes the current
    ''' file. The separator is written while the counter is still below the count, so the call that
    ''' brings it up to the count leaves it out.
    ''' </summary>
    Private Sub ParseResult(result As String, fileCount As String)
        _ScanTime += ResourceBlob.ReadDouble(19556)
        ' When an output file was given but no longer exists, the result is dropped and only the
        ' counter changes.
        If String.IsNullOrEmpty(_OutputFile) OrElse File.Exists(_OutputFile) Then
            ' Split uses a blob limit and compare mode. UBound of 0 means the separator was
            ' absent, and the whole trimmed output is then reported as one message with no entry
            ' recorded.
            Dim parts() As String = Split(result, StringTable.GetString(22432), ResourceBlob.ReadInt32(19564), CType(ResourceBlob.ReadInt32(19568), CompareMethod))
            If UBound(parts) = 0 Then
                If String.IsNullOrEmpty(_OutputFile) Then
                    Select Case _OutputFormat
                        Case StringTable.GetString(10753)
                            Console.WriteLine(StringTable.GetString(48821) & result.Trim())
                        Case StringTable.GetString(35908)
                            Console.Write(StringTable.GetString(48834) & result.Trim() & StringTable.GetString(48883))
                            If _ScanTime < CDbl(fileCount) Then
                                Console.Write(StringTable.GetString(14645))
                            End If
                        Case StringTable.GetString(35877)
                            Console.Write(StringTable.GetString(48888) & result.Trim() & StringTable.GetString(48949))
                    End Select
                Else
                    Select Case _OutputFormat
                        Case StringTable.GetString(35877)
                            WriteReport(_OutputFile, StringTable.GetString(48978) & fileCount & StringTable.GetString(47847) & CStr(_ScanTime) & StringTable.GetString(47880) & CStr(_VirusFound.Count) & StringTable.GetString(48576) & _VirusFoundCommand & StringTable.GetString(49051))
                        Case StringTable.GetString(35908)
                            WriteReport(_OutputFile, StringTable.GetString(49074) & fileCount & StringTable.GetString(49129) & CStr(_ScanTime) & StringTable.GetString(48751) & CStr(_VirusFound.Count) & StringTable.GetString(49152) & _VirusFoundCommand & StringTable.GetString(44007))
                    End Select
                End If
            ElseIf parts(ResourceBlob.ReadInt32(19676)).Trim() = StringTable.GetString(1603) Then
                If String.IsNullOrEmpty(_OutputFile) Then
                    Select Case _OutputFormat
                        Case StringTable.GetString(10753)
                            Console.WriteLine(StringTable.GetString(49199) & parts(ResourceBlob.ReadInt32(19696)).Trim())
                        Case StringTable.GetString(35908)
                            Console.Write(StringTable.GetString(49206) & Web.HttpUtility.JavaScriptStringEncode(parts(ResourceBlob.ReadInt32(19700)).Trim()) & StringTable.GetString(48883))
                            If _ScanTime < CDbl(fileCount) Then
                                Console.Write(StringTable.GetString(14645))
                            End If
                        Case StringTable.GetString(35877)
                            Console.Write(StringTable.GetString(49253) & parts(ResourceBlob.ReadInt32(19704)).Trim() & StringTable.GetString(48949))
                    End Select
                Else
                    Select Case _OutputFormat
                        Case StringTable.GetString(35877)
                            WriteReport(_OutputFile, StringTable.GetString(48978) & fileCount & StringTable.GetString(47847) & CStr(_ScanTime) & StringTable.GetString(47880) & CStr(_VirusFound.Count) & StringTable.GetString(49308) & parts(ResourceBlob.ReadInt32(19752)).Trim() & StringTable.GetString(49337) & _VirusFoundCommand & StringTable.GetString(49051))
                        Case StringTable.GetString(35908)
                            WriteReport(_OutputFile, StringTable.GetString(49372) & fileCount & StringTable.GetString(49429) & CStr(_ScanTime) & StringTable.GetString(48751) & CStr(_VirusFound.Count) & StringTable.GetString(49454) & Web.HttpUtility.JavaScriptStringEncode(parts(ResourceBlob.ReadInt32(19804)).Trim()) & StringTable.GetString(49475) & _VirusFoundCommand & StringTable.GetString(44007))
                    End Select
                End If
            ElseIf parts(ResourceBlob.ReadInt32(19820)).Trim().Substring(parts(ResourceBlob.ReadInt32(19824)).Trim().Length - ResourceBlob.ReadInt32(19828)) = StringTable.GetString(15266) Then
                _HasVirus = ResourceBlob.ReadInt32(19836) <> 0
                Dim virusName As String = parts(ResourceBlob.ReadInt32(19840)).Trim().Replace(StringTable.GetString(22437), "").Trim()
                _VirusFound(parts(ResourceBlob.ReadInt32(19844)).Trim()) = virusName
                If String.IsNullOrEmpty(_OutputFile) Then
                    Select Case _OutputFormat
                        Case StringTable.GetString(10753)
                            Console.WriteLine(virusName & StringTable.GetString(1647) & parts(ResourceBlob.ReadInt32(19860)).Trim())
                        Case StringTable.GetString(35908)
                            Console.Write(StringTable.GetString(49502) & virusName & StringTable.GetString(49523) & Web.HttpUtility.JavaScriptStringEncode(parts(ResourceBlob.ReadInt32(19884)).Trim()) & StringTable.GetString(48883))
                            If _ScanTime < CDbl(fileCount) Then
                                Console.Write(StringTable.GetString(14645))
                            End If
                        Case StringTable.GetString(35877)
                            Console.Write(StringTable.GetString(49546) & virusName & StringTable.GetString(49571) & parts(ResourceBlob.ReadInt32(19912)).Trim() & StringTable.GetString(48949))
                    End Select
                Else
                    ' The list is rebuilt only in the file branch, because only the file report
                    ' embeds it; console output prints just the current entry.
                    _VirusFoundCommand = CStr(GetVirusFoundList())
                    Select Case _OutputFormat
                        Case StringTable.GetString(35877)
                            WriteReport(_OutputFile, StringTable.GetString(48978) & fileCount & StringTable.GetString(47847) & CStr(_ScanTime) & StringTable.GetString(47880) & CStr(_VirusFound.Count) & StringTable.GetString(49308) & parts(ResourceBlob.ReadInt32(19976)).Trim() & StringTable.GetString(49337) & _VirusFoundCommand & StringTable.GetString(49051))
                        Case StringTable.GetString(35908)
                            WriteReport(_OutputFile, StringTable.GetString(49074) & fileCount & StringTable.GetString(49429) & CStr(_ScanTime) & StringTable.GetString(48751) & CStr(_VirusFound.Count) & StringTable.GetString(49454) & Web.HttpUtility.JavaScriptStringEncode(parts(ResourceBlob.ReadInt32(20028)).Trim()) & StringTable.GetString(49475) & _VirusFoundCommand & StringTable.GetString(44007))
                    End Select
                End If
            ElseIf parts(ResourceBlob.ReadInt32(20044)).Trim().Substring(parts(ResourceBlob.ReadInt32(20048)).Trim().Length - ResourceBlob.ReadInt32(20052)) = StringTable.GetString(15065) Then
                If String.IsNullOrEmpty(_OutputFile) Then
                    Select Case _OutputFormat
                        Case StringTable.GetString(10753)
                            Console.WriteLine(StringTable.GetString(48821) & parts(ResourceBlob.ReadInt32(20072)).Trim())
                        Case StringTable.GetString(35908)
                            Console.Write(StringTable.GetString(49598) & Web.HttpUtility.JavaScriptStringEncode(parts(ResourceBlob.ReadInt32(20076)).Trim()) & StringTable.GetString(48883))
                            If _ScanTime < CDbl(fileCount) Then
                                Console.Write(StringTable.GetString(14645))
                            End If
                        Case StringTable.GetString(35877)
                            Console.Write(StringTable.GetString(48888) & parts(ResourceBlob.ReadInt32(20080)).Trim() & StringTable.GetString(48949))
                    End Select
                Else
                    Select Case _OutputFormat
                        Case StringTable.GetString(35877)
                            WriteReport(_OutputFile, StringTable.GetString(48978) & fileCount & StringTable.GetString(47847) & CStr(_ScanTime) & StringTable.GetString(47880) & CStr(_VirusFound.Count) & StringTable.GetString(49308) & parts(ResourceBlob.ReadInt32(20128)).Trim() & StringTable.GetString(49337) & _VirusFoundCommand & StringTable.GetString(49051))
                        Case StringTable.GetString(35908)
                            WriteReport(_OutputFile, StringTable.GetString(49074) & fileCount & StringTable.GetString(49429) & CStr(_ScanTime) & StringTable.GetString(48751) & CStr(_VirusFound.Count) & StringTable.GetString(49454) & Web.HttpUtility.JavaScriptStringEncode(parts(ResourceBlob.ReadInt32(20180)).Trim()) & StringTable.GetString(49475) & _VirusFoundCommand & StringTable.GetString(44007))
                    End Select
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Concatenates one entry per dictionary pair for either file format; any other format yields
    ''' an empty string. In the format that encodes names with JavaScriptStringEncode, only the name
    ''' is encoded and the path is not.
    ''' </summary>
    Private Function GetVirusFoundList() As Object
        Dim text As String = String.Empty
        For Each item As Object In _VirusFound
            If _OutputFormat = StringTable.GetString(35908) Then
                text = CStr(text & (StringTable.GetString(49651) & CallByName(item, StringTable.GetString(13702), CallType.Get) & StringTable.GetString(49670) & Web.HttpUtility.JavaScriptStringEncode(CStr(CallByName(item, StringTable.GetString(13695), CallType.Get))) & StringTable.GetString(49691)))
            End If
            If _OutputFormat = StringTable.GetString(35877) Then
                text = CStr(text & (StringTable.GetString(49698) & CallByName(item, StringTable.GetString(13702), CallType.Get) & StringTable.GetString(49729) & CallByName(item, StringTable.GetString(13695), CallType.Get) & StringTable.GetString(49756)))
            End If
        Next
        ' A trailing separator is cut with Substring using a blob start and the length minus a
        ' blob count.
        If text.EndsWith(StringTable.GetString(14645)) Then
            text = text.Substring(ResourceBlob.ReadInt32(20220), text.Length - ResourceBlob.ReadInt32(20224))
        End If
        Return text
    End Function

    ''' <summary>
    ''' File mode, access and share come from the blob. The nested Using blocks close the writer and
    ''' the stream even if WriteLine throws. Each call writes the text followed by a line
    ''' terminator.
    ''' </summary>
    Private Sub WriteReport(filePath As String, reportText As String)
        Using fileStream As Stream = File.Open(filePath, CType(ResourceBlob.ReadInt32(20228), FileMode), CType(ResourceBlob.ReadInt32(20232), FileAccess), CType(ResourceBlob.ReadInt32(20236), FileShare))
            Using writer As StreamWriter = New StreamWriter(fileStream)
                writer.WriteLine(reportText)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The disposing argument is ignored; the dictionary and command text are released the first
    ''' time only, guarded by disposedValue, which is set from a blob flag.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If Not IsNothing(_VirusFound) Then
                _VirusFound.Clear()
            End If
            _VirusFound = Nothing
            _VirusFoundCommand = Nothing
            disposedValue = ResourceBlob.ReadInt32(20240) <> 0
        End If
    End Sub

    ''' <summary>
    ''' Calls the overridable overload with a blob flag, then suppresses finalization as in the
    ''' standard dispose pattern.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(ResourceBlob.ReadInt32(20248) <> 0)
        GC.SuppressFinalize(Me)
    End Sub
End Class
