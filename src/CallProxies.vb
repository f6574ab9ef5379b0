Imports System.IO
Imports System.Web

' Call proxies of the file watch, scan queue, scan results, scheduled tick and SimpleScan. Each one
' is the single call its callers show; some callers use Run, Execute and Invoke alike.

#Region "Text, numbers and dates"

''' <summary>InStr(start, text, sought, compare).</summary>
Friend NotInheritable Class SingletonHolder001
    Public Shared Function Invoke(start As Integer, text As String, sought As String, compare As CompareMethod) As Integer
        Return InStr(start, text, sought, compare)
    End Function
End Class

''' <summary>LCase.</summary>
Friend NotInheritable Class InstanceHolder124
    Public Shared Function Run(value As String) As String
        Return LCase(value)
    End Function
    Public Shared Function Execute(value As String) As String
        Return LCase(value)
    End Function
    Public Shared Function Invoke(value As String) As String
        Return LCase(value)
    End Function
End Class

''' <summary>String.Compare(a, b, ignoreCase): 0 when equal.</summary>
Friend NotInheritable Class MarkerType117
    Public Shared Function Invoke(a As String, b As String, ignoreCase As Boolean) As Integer
        Return String.Compare(a, b, ignoreCase)
    End Function
End Class

''' <summary>String.IsNullOrEmpty.</summary>
Friend NotInheritable Class InstanceHolder44
    Public Shared Function Invoke(value As String) As Boolean
        Return String.IsNullOrEmpty(value)
    End Function
End Class

''' <summary>String.Concat of two parts.</summary>
Friend NotInheritable Class SingletonHolder021
    Public Shared Function Invoke(a As String, b As String) As String
        Return String.Concat(a, b)
    End Function
End Class

''' <summary>String.Concat of three parts.</summary>
Friend NotInheritable Class MarkerType005
    Public Shared Function Invoke(a As String, b As String, c As String) As String
        Return String.Concat(a, b, c)
    End Function
End Class

''' <summary>Text of any value (Convert.ToString).</summary>
Friend NotInheritable Class SingletonHolder066
    Public Shared Function Invoke(value As Object) As String
        Return Convert.ToString(value)
    End Function
End Class

''' <summary>text.Replace(find, replacement).</summary>
Friend NotInheritable Class StringReplacer
    Public Shared Function Run(text As String, find As String, replacement As String) As String
        Return text.Replace(find, replacement)
    End Function
    Public Shared Function Invoke(text As String, find As String, replacement As String) As String
        Return text.Replace(find, replacement)
    End Function
End Class

''' <summary>ChrW.</summary>
Friend NotInheritable Class CharConverter
    Public Shared Function Invoke(code As Integer) As Char
        Return ChrW(code)
    End Function
End Class

''' <summary>String.Join(separator, values).</summary>
Friend NotInheritable Class InstanceHolder075
    Public Shared Function Invoke(values As String(), separator As String) As String
        Return String.Join(separator, values)
    End Function
End Class

''' <summary>CStr of an Integer.</summary>
Friend NotInheritable Class IntFormatter
    Public Shared Function Invoke(value As Integer) As String
        Return CStr(value)
    End Function
End Class

''' <summary>CStr of a Long.</summary>
Friend NotInheritable Class InstanceHolder75
    Public Shared Function Invoke(value As Long) As String
        Return CStr(value)
    End Function
End Class

''' <summary>CStr of a Boolean.</summary>
Friend NotInheritable Class MarkerType108
    Public Shared Function Invoke(value As Boolean) As String
        Return CStr(value)
    End Function
End Class

''' <summary>Val.</summary>
Friend NotInheritable Class InstanceHolder1062
    Public Shared Function Invoke(text As String) As Double
        Return Val(text)
    End Function
End Class

''' <summary>a - b.</summary>
Friend NotInheritable Class ValueSubtractor
    Public Shared Function Invoke(a As Double, b As Double) As Double
        Return a - b
    End Function
End Class

''' <summary>DateTime.Now.</summary>
Friend NotInheritable Class ClockNow
    Public Shared Function Invoke() As DateTime
        Return DateTime.Now
    End Function
End Class

''' <summary>DateTime.Now.</summary>
Friend NotInheritable Class InstanceHolder048
    Public Shared Function Invoke() As DateTime
        Return DateTime.Now
    End Function
End Class

''' <summary>Date.Compare.</summary>
Friend NotInheritable Class DateComparer
    Public Shared Function Invoke(a As DateTime, b As DateTime) As Integer
        Return Date.Compare(a, b)
    End Function
End Class

''' <summary>Year.</summary>
Friend NotInheritable Class MarkerType042
    Public Shared Function Invoke(value As DateTime) As Integer
        Return Year(value)
    End Function
End Class

''' <summary>Hour.</summary>
Friend NotInheritable Class InstanceHolder134
    Public Shared Function Invoke(value As DateTime) As Integer
        Return Hour(value)
    End Function
End Class

''' <summary>Seconds since midnight (DateAndTime.Timer).</summary>
Friend NotInheritable Class SingletonHolder022
    Public Shared Function Invoke() As Double
        Return DateAndTime.Timer
    End Function
End Class

''' <summary>Thread.Sleep.</summary>
Friend NotInheritable Class InstanceHolder045
    Public Shared Sub Invoke(milliseconds As Integer)
        Threading.Thread.Sleep(milliseconds)
    End Sub
End Class

#End Region

#Region "Files, folders and watcher events"

''' <summary>e.FullPath.</summary>
Friend NotInheritable Class EventArgsReader
    Public Shared Function Run(e As FileSystemEventArgs) As String
        Return e.FullPath
    End Function
    Public Shared Function Execute(e As FileSystemEventArgs) As String
        Return e.FullPath
    End Function
End Class

''' <summary>e.OldFullPath.</summary>
Friend NotInheritable Class SharedHolder061
    Public Shared Function Execute(e As RenamedEventArgs) As String
        Return e.OldFullPath
    End Function
End Class

''' <summary>e.ChangeType.</summary>
Friend NotInheritable Class InstanceHolder0232
    Public Shared Function Run(e As FileSystemEventArgs) As WatcherChangeTypes
        Return e.ChangeType
    End Function
End Class

''' <summary>Path.GetExtension.</summary>
Friend NotInheritable Class ExtensionExtractor
    Public Shared Function Invoke(path As String) As String
        Return IO.Path.GetExtension(path)
    End Function
End Class

''' <summary>Path.GetDirectoryName.</summary>
Friend NotInheritable Class SingletonHolder002
    Public Shared Function Invoke(path As String) As String
        Return IO.Path.GetDirectoryName(path)
    End Function
End Class

''' <summary>Path.GetFileName.</summary>
Friend NotInheritable Class MarkerType007
    Public Shared Function Invoke(path As String) As String
        Return IO.Path.GetFileName(path)
    End Function
End Class

''' <summary>Path.GetTempPath.</summary>
Friend NotInheritable Class InstanceHolder104
    Public Shared Function Invoke() As String
        Return IO.Path.GetTempPath()
    End Function
End Class

''' <summary>File.Exists.</summary>
Friend NotInheritable Class BoolParser
    Public Shared Function Invoke(path As String) As Boolean
        Return File.Exists(path)
    End Function
End Class

''' <summary>File.GetLastWriteTime.</summary>
Friend NotInheritable Class InstanceHolder5
    Public Shared Function Invoke(path As String) As DateTime
        Return File.GetLastWriteTime(path)
    End Function
End Class

''' <summary>SystemOS.File.IsBlocked: the file cannot be opened exclusively.</summary>
Friend NotInheritable Class InstanceHolder1452
    Public Shared Function Invoke(path As String) As Boolean
        Return SystemOS.File.IsBlocked(path)
    End Function
End Class

''' <summary>SystemOS.File.Size.</summary>
Friend NotInheritable Class SingletonHolder081
    Public Shared Function Invoke(path As String) As Long
        Return SystemOS.File.Size(path)
    End Function
End Class

''' <summary>SystemOS.File.Size.</summary>
Friend NotInheritable Class InstanceHolder132
    Public Shared Function Execute(path As String) As Long
        Return SystemOS.File.Size(path)
    End Function
End Class

''' <summary>SystemOS.File.VericateWindowsFile: a Microsoft-signed .exe is not scanned.</summary>
Friend NotInheritable Class FileExclusionCheck
    Public Shared Function Invoke(path As String) As Boolean
        Return SystemOS.File.VericateWindowsFile(path)
    End Function
End Class

''' <summary>Directory.Exists.</summary>
Friend NotInheritable Class InstanceHolder0082
    Public Shared Function Invoke(path As String) As Boolean
        Return Directory.Exists(path)
    End Function
End Class

''' <summary>Directory.Delete(path, recursive).</summary>
Friend NotInheritable Class StateSetter
    Public Shared Sub Invoke(path As String, recursive As Boolean)
        Directory.Delete(path, recursive)
    End Sub
End Class

''' <summary>Directory.CreateDirectory.</summary>
Friend NotInheritable Class InstanceHolder055
    Public Shared Function Invoke(path As String) As DirectoryInfo
        Return Directory.CreateDirectory(path)
    End Function
End Class

#End Region

#Region "Lists and dictionaries"

''' <summary>list.Contains.</summary>
Friend NotInheritable Class ListContains
    Public Shared Function Run(list As List(Of String), item As String) As Boolean
        Return list.Contains(item)
    End Function
    Public Shared Function Execute(list As List(Of String), item As String) As Boolean
        Return list.Contains(item)
    End Function
End Class

''' <summary>list.Add.</summary>
Friend NotInheritable Class SharedHolder99
    Public Shared Sub Run(list As List(Of String), item As String)
        list.Add(item)
    End Sub
    Public Shared Sub Execute(list As List(Of String), item As String)
        list.Add(item)
    End Sub
End Class

''' <summary>list.Count.</summary>
Friend NotInheritable Class ListCounter
    Public Shared Function Run(list As List(Of String)) As Integer
        Return list.Count
    End Function
End Class

''' <summary>list.RemoveAt.</summary>
Friend NotInheritable Class SharedHolder74
    Public Shared Sub Run(list As List(Of String), index As Integer)
        list.RemoveAt(index)
    End Sub
End Class

''' <summary>list.Clear.</summary>
Friend NotInheritable Class InstanceHolder1122
    Public Shared Sub Run(list As List(Of String))
        list.Clear()
    End Sub
End Class

''' <summary>dictionary.ContainsKey.</summary>
Friend NotInheritable Class InstanceHolder1262
    Public Shared Function Run(dictionary As Dictionary(Of String, DateTime), key As String) As Boolean
        Return dictionary.ContainsKey(key)
    End Function
    Public Shared Function Execute(dictionary As Dictionary(Of String, DateTime), key As String) As Boolean
        Return dictionary.ContainsKey(key)
    End Function
End Class

''' <summary>GlobalVariables.RecentTaskList.ContainsKey: the file was handed to the scanner lately.</summary>
Friend NotInheritable Class MarkerType063
    Public Shared Function Invoke(path As String) As Boolean
        Return GlobalVariables.RecentTaskList.ContainsKey(path)
    End Function
End Class

''' <summary>The dictionary's indexer: the path keeps one threat name.</summary>
Friend NotInheritable Class SharedHolder004
    Public Shared Sub Run(dictionary As Dictionary(Of String, String), key As String, value As String)
        dictionary(key) = value
    End Sub
End Class

#End Region

#Region "Service rules, queue and logs"

''' <summary>Service.isPathInclude.</summary>
Friend NotInheritable Class DestinationResolver
    Public Shared Function Invoke(svc As Service, path As String, extension As String) As String
        Return svc.isPathInclude(path, extension)
    End Function
End Class

''' <summary>Service.isPathExclude.</summary>
Friend NotInheritable Class SenderAllowCheck
    Public Shared Function Invoke(svc As Service, path As String) As Boolean
        Return svc.isPathExclude(path)
    End Function
End Class

''' <summary>Service.isPathExcludeInNoExt.</summary>
Friend NotInheritable Class ServiceBusyCheck
    Public Shared Function Invoke(svc As Service, path As String) As Boolean
        Return svc.isPathExcludeInNoExt(path)
    End Function
End Class

''' <summary>Service.AddFileToScan.</summary>
Friend NotInheritable Class MarkerType067
    Public Shared Sub Invoke(svc As Service, path As String)
        svc.AddFileToScan(path)
    End Sub
End Class

''' <summary>Service.WriteScan.</summary>
Friend NotInheritable Class InstanceHolder022
    Public Shared Sub Invoke(svc As Service, code As String, message As String, data As List(Of String))
        svc.WriteScan(code, message, data)
    End Sub
End Class

''' <summary>Service.WriteExclude.</summary>
Friend NotInheritable Class MarkerType077
    Public Shared Sub Invoke(svc As Service, code As String, message As String, data As List(Of String))
        svc.WriteExclude(code, message, data)
    End Sub
End Class

''' <summary>Service.CleanRecentTask.</summary>
Friend NotInheritable Class InstanceHolder0442
    Public Shared Sub Invoke(svc As Service)
        svc.CleanRecentTask()
    End Sub
End Class

#End Region

#Region "Scheduled tick"

''' <summary>Funciones.CheckClamFscan(ClamAV folder, start log).</summary>
Friend NotInheritable Class MarkerType118
    Public Shared Sub Invoke(clamAvPath As String, startLog As Boolean)
        CheckClamFscan(clamAvPath, startLog)
    End Sub
End Class

''' <summary>SystemOS.Services.Reset(service, timeout).</summary>
Friend NotInheritable Class InstanceHolder078
    Public Shared Function Invoke(serviceName As String, timeout As TimeSpan) As Boolean
        Return SystemOS.Services.Reset(serviceName, timeout)
    End Function
End Class

''' <summary>SystemOS.Services.IsRunning.</summary>
Friend NotInheritable Class InstanceHolder60
    Public Shared Function Invoke(serviceName As String) As Boolean
        Return SystemOS.Services.IsRunning(serviceName)
    End Function
End Class

''' <summary>SystemOS.CallExeAndFastExit(path, arguments).</summary>
Friend NotInheritable Class InstanceHolder20
    Public Shared Sub Invoke(pathExe As String, arguments As String)
        SystemOS.CallExeAndFastExit(pathExe, arguments)
    End Sub
End Class

''' <summary>The program folder (AppDomain.CurrentDomain.BaseDirectory).</summary>
Friend NotInheritable Class InstanceHolder143
    Public Shared Function Invoke() As String
        Return AppDomain.CurrentDomain.BaseDirectory
    End Function
End Class

''' <summary>My.Application.</summary>
Friend NotInheritable Class AppAssembly
    Public Shared ReadOnly Property Value As Microsoft.VisualBasic.ApplicationServices.ApplicationBase
        Get
            Return My.Application
        End Get
    End Property
    Public Shared ReadOnly Property Instance As Microsoft.VisualBasic.ApplicationServices.ApplicationBase
        Get
            Return My.Application
        End Get
    End Property
End Class

''' <summary>application.Info.</summary>
Friend NotInheritable Class InstanceHolder0122
    Public Shared Function Run(application As Microsoft.VisualBasic.ApplicationServices.ApplicationBase) As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        Return application.Info
    End Function
    Public Shared Function Execute(application As Microsoft.VisualBasic.ApplicationServices.ApplicationBase) As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        Return application.Info
    End Function
End Class

''' <summary>info.DirectoryPath.</summary>
Friend NotInheritable Class LocationReader
    Public Shared Function Execute(info As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo) As String
        Return info.DirectoryPath
    End Function
End Class

''' <summary>info.AssemblyName.</summary>
Friend NotInheritable Class SharedHolder91
    Public Shared Function Run(info As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo) As String
        Return info.AssemblyName
    End Function
End Class

''' <summary>timer.Stop.</summary>
Friend NotInheritable Class MarkerType006
    Public Shared Sub Run(timer As Timers.Timer)
        timer.Stop()
    End Sub
End Class

''' <summary>timer.Interval = interval.</summary>
Friend NotInheritable Class InstanceHolder1142
    Public Shared Sub Run(timer As Timers.Timer, interval As Double)
        timer.Interval = interval
    End Sub
End Class

''' <summary>timer.Start.</summary>
Friend NotInheritable Class SharedHolder82
    Public Shared Sub Run(timer As Timers.Timer)
        timer.Start()
    End Sub
End Class

#End Region

#Region "SimpleScan"

''' <summary>Funciones.WriteFileandClose(file, text, append).</summary>
Friend NotInheritable Class InstanceHolder065
    Public Shared Function Invoke(fileName As String, text As String, append As Boolean) As Boolean
        Return WriteFileandClose(fileName, text, append)
    End Function
End Class

''' <summary>Funciones.GetPathTempLog.</summary>
Friend NotInheritable Class MarkerType121
    Public Shared Function Invoke() As String
        Return GetPathTempLog()
    End Function
End Class

''' <summary>Funciones.IsMEInstalled.</summary>
Friend NotInheritable Class InstanceHolder0312
    Public Shared Function Invoke(checkService As Boolean) As Boolean
        Return IsMEInstalled(checkService)
    End Function
End Class

''' <summary>Funciones.GetMailEnablePostOffices.</summary>
Friend NotInheritable Class InstanceHolder141
    Public Shared Function Invoke() As String
        Return GetMailEnablePostOffices()
    End Function
End Class

''' <summary>Funciones.IsSMInstalled.</summary>
Friend NotInheritable Class OptionChecker
    Public Shared Function Invoke(check As Boolean) As Object
        Return IsSMInstalled(check)
    End Function
End Class

''' <summary>Funciones.GetSmarterMailPostOffices.</summary>
Friend NotInheritable Class MarkerType054
    Public Shared Function Invoke() As String
        Return GetSmarterMailPostOffices()
    End Function
End Class

''' <summary>Funciones.PleskExtSetting(key, value): reads the key when value is Nothing.</summary>
Friend NotInheritable Class InstanceHolder57
    Public Shared Function Invoke(key As String, value As String) As String
        Return PleskExtSetting(key, value)
    End Function
End Class

''' <summary>startInfo.UseShellExecute.</summary>
Friend NotInheritable Class SharedHolder98
    Public Shared Sub Run(startInfo As ProcessStartInfo, value As Boolean)
        startInfo.UseShellExecute = value
    End Sub
End Class

''' <summary>startInfo.CreateNoWindow.</summary>
Friend NotInheritable Class SharedHolder80
    Public Shared Sub Run(startInfo As ProcessStartInfo, value As Boolean)
        startInfo.CreateNoWindow = value
    End Sub
End Class

''' <summary>startInfo.RedirectStandardOutput.</summary>
Friend NotInheritable Class InstanceHolder094
    Public Shared Sub Run(startInfo As ProcessStartInfo, value As Boolean)
        startInfo.RedirectStandardOutput = value
    End Sub
End Class

''' <summary>startInfo.RedirectStandardError.</summary>
Friend NotInheritable Class SharedHolder18
    Public Shared Sub Run(startInfo As ProcessStartInfo, value As Boolean)
        startInfo.RedirectStandardError = value
    End Sub
End Class

''' <summary>startInfo.RedirectStandardInput.</summary>
Friend NotInheritable Class StartInfoOption
    Public Shared Sub Run(startInfo As ProcessStartInfo, value As Boolean)
        startInfo.RedirectStandardInput = value
    End Sub
End Class

''' <summary>process.WaitForExit.</summary>
Friend NotInheritable Class ProcessWaiter
    Public Shared Sub Run(process As Process)
        process.WaitForExit()
    End Sub
End Class

''' <summary>process.StandardOutput.</summary>
Friend NotInheritable Class OutputStreamGetter
    Public Shared Function Run(process As Process) As StreamReader
        Return process.StandardOutput
    End Function
End Class

''' <summary>reader.ReadToEnd.</summary>
Friend NotInheritable Class InstanceHolder095
    Public Shared Function Run(reader As StreamReader) As String
        Return reader.ReadToEnd()
    End Function
End Class

''' <summary>process.Dispose.</summary>
Friend NotInheritable Class MarkerType024
    Public Shared Sub Run(process As Process)
        process.Dispose()
    End Sub
End Class

''' <summary>HttpUtility.JavaScriptStringEncode, for the JSON report.</summary>
Friend NotInheritable Class SingletonHolder129
    Public Shared Function Invoke(text As String) As String
        Return HttpUtility.JavaScriptStringEncode(text)
    End Function
End Class

#End Region

Namespace Global.Singletons

    ''' <summary>CStr; reached bare through Imports Singletons and as Singletons.StringConverter.</summary>
    Friend NotInheritable Class StringConverter
        Public Shared Function Run(value As Object) As String
            Return CStr(value)
        End Function
        Public Shared Function Execute(value As Object) As String
            Return CStr(value)
        End Function
        Public Shared Function Invoke(value As Object) As String
            Return CStr(value)
        End Function
    End Class

End Namespace
