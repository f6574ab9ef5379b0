Imports System.IO
Imports System.Management
Imports System.Net.NetworkInformation
Imports System.Runtime.InteropServices
Imports System.Text

Partial Public Class SystemOS
    Partial Public Class Machine

        Public Shared Function GetNetworks() As IEnumerable(Of String)
            ' Only adapters whose type value is 108 are kept. Each address is the PhysicalAddress
            ' string, hex digits without separators. Where and Select run each time the result is
            ' enumerated, over the adapter list taken at call time.
            Return NetworkInterface.GetAllNetworkInterfaces() _
                .Where(Function(e) CInt(e.NetworkInterfaceType) = 108) _
                    .Select(Function(e) e.GetPhysicalAddress.ToString())

        End Function

    End Class
    Partial Public Class MemoryProcess
        ''' <summary>
        ''' Open an existing thread object
        ''' </summary>
        ''' <param name="threadAccess">threadAccess- The access to the thread object. This access right is checked against the security descriptor for the thread. This parameter can be one or more of the thread access rights from winnt.h</param>
        ''' <param name="inheritHandle">inheritHandle - If this value is TRUE, processes created by this process will inherit the handle. Otherwise, the processes do not inherit this handle.</param>
        ''' <param name="threadId">threadId - The thread identifier to be opened.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Auto)> _
        Private Shared Function OpenThread(ByVal threadAccess As ThreadAccess, ByVal inheritHandle As Boolean, ByVal threadId As UInteger) As IntPtr
        End Function

        ''' <summary>
        ''' Closes an open object handle
        ''' </summary>
        ''' <param name="hObject">hObject - A valid handle to an open object.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Auto)> _
        Private Shared Function CloseHandle(ByVal hObject As IntPtr) As Boolean
        End Function

        ''' <summary>
        ''' Suspends the specified thread.
        ''' </summary>
        ''' <param name="hThread">hThread - The handle to the thread that is to be suspending. The handle must have the THREAD_SUSPEND_RESUME access right. For more information, see Thread Security and Access Rights.</param>
        ''' <returns>If the function succeeds, the return value is the thread's previous suspend count; otherwise, it is (DWORD) -1. To get extended error information, call GetLastError.</returns>
        ''' <remarks></remarks>
        <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Auto)> _
        Private Shared Function SuspendThread(ByVal hThread As IntPtr) As UInteger
        End Function

        ''' <summary>
        ''' Resumes execution of the application
        ''' </summary>
        ''' <param name="hThread">hThread - A handle to the thread to be resumed.</param>
        ''' <returns>If the function succeeds, the return value is the thread's previous suspend count; otherwise, it is -1. To get extended error information, call GetLastError.</returns>
        ''' <remarks></remarks>
        <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Auto)> _
        Private Shared Function ResumeThread(ByVal hThread As IntPtr) As Integer
        End Function



        ''' <summary>
        ''' Set the working set size of the specified process.
        ''' </summary>
        ''' <param name="proc">Handle to the process that controls with moves of the working set pages to the paging file.</param>
        ''' <param name="minimumWorkingSetSize">Minimum working set size for the process. The virtual memory manager attempts to keep at least this much memory resident in the process whenever the process is active.</param>
        ''' <param name="maximumWorkingSetSize">Maximum working set size for the process. The virtual memory manager attempts to keep no more than this much memory resident in the process whenever the process is active when memory is in short supply.</param>
        ''' <returns>If the function succeeds, the return value is true, the result of the call is true.</returns>
        ''' <remarks> The SetProcessWorkingSetSize function sets the maximum and minimum working set sizes for the specified process. The working set of a process is the set of memory pages currently visible to the process in physical RAM memory. These pages are resident, and available for an application to use without triggering a page fault.
        ''' If both dwMinimumWorkingSetSize and dwMaximumWorkingSetSize are (SIZE_T)(-1), the function removes as many pages as possible from the working set of the specified process.
        ''' The function stores the minimum and maximum working set size values in the process object. The actual minimum working set size may be larger than the specified value, depending on the number of pages the application has locked using the VirtualLock function. The actual maximum may also be larger, depending on the number of pages locked.
        ''' To set the maximum and minimum working set size values for a computer's physical RAM memory, use the Performance Monitor Working Set object. For more information, see Memory Object.
        ''' </remarks>
        <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Auto)> _
        Private Shared Function SetProcessWorkingSetSize(ByVal proc As IntPtr, ByVal minimumWorkingSetSize As IntPtr, ByVal maximumWorkingSetSize As IntPtr) As Boolean
        End Function
        ''' <summary>
        ''' Retrieves the full name of the executable image for the specified process.
        ''' </summary>
        ''' <param name="hProcess">A handle to the process. The handle must have the PROCESS_QUERY_INFORMATION or PROCESS_QUERY_LIMITED_INFORMATION access right. For more information, see Process Security and Access Rights.</param>
        ''' <param name="dwFlags">This parameter can be 0 to use Win32 path format or PROCESS_NAME_NATIVE to use the native system path format.</param>
        ''' <param name="lpExeName">Pointer to a null-terminated string that receives the path to the executable file that was used to create the process.</param>
        ''' <param name="lpdwSize">Size of the lpExeName buffer, in characters. This value receives the number of characters copied to the buffer or the necessary buffer size if the buffer is too small.</param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Auto)> _
        Private Shared Function QueryFullProcessImageName(ByVal hProcess As IntPtr, ByVal dwFlags As Int32, ByVal lpExeName As StringBuilder, ByRef lpdwSize As Int32) As Boolean
        End Function
        ''' <summary>
        ''' Calculates the memory used by the computer
        ''' </summary>
        ''' <returns>Return used memory</returns>
        ''' <remarks></remarks>
        Public Shared Function UsedRAM() As Long
            ' Working set, in bytes, of the process GetProcessActive returns.
            Return GetProcessActive().WorkingSet64
        End Function


        ''' <summary>
        ''' For each thread of each proceso, the current executing tasks are passed to a suspension state, 
        ''' so that they do not occupy memory, if the resumption of those threads is not successful by the time 
        ''' of freeing the memory, we return them to their previous state by resuming them. 
        ''' </summary>
        ''' <returns>Return value is true, the result of the call is true.</returns>
        ''' <remarks>Only run if user have privilege administrator</remarks>
        Public Shared Function CleanRAM() As Boolean
            ' Calls the Integer overload, where pid 0 means the pid is resolved from this
            ' executable's name.
            Return CleanRAM(0)
        End Function
        Public Shared Function CleanRAM(Optional ByVal nameProcess As String = Nothing) As Boolean
            ' An unknown name gives pid 0 from GetPidFromNameExe, so it takes the same path as a
            ' call with no pid.
            Return If(String.IsNullOrEmpty(nameProcess), CleanRAM(), CleanRAM(GetPidFromNameExe(nameProcess)))
        End Function
        ''' <summary>
        ''' For each thread of each proceso, the current executing tasks are passed to a suspension state, 
        ''' so that they do not occupy memory, if the resumption of those threads is not successful by the time 
        ''' of freeing the memory, we return them to their previous state by resuming them. 
        ''' </summary>
        ''' <returns>Return value is true, the result of the call is true.</returns>
        ''' <remarks>Only run if user have privilege administrator</remarks>
        Public Shared Function CleanRAM(Optional ByVal pid As Integer = 0) As Boolean
            Dim AndExe As Boolean = False


            Try

                Using procesos As Process = Process.GetCurrentProcess()

                    If pid = Nothing OrElse pid = 0 Then
                        ' Takes the first process sharing this executable's name, which need not
                        ' be this instance when several run. If it is this instance, the check
                        ' below returns False.
                        Dim pidFinded As Integer = Process.GetProcessesByName(procesos.ProcessName).GetValue(0).Id
                        pid = pidFinded
                        ' Marks the defaulted pid so that an error on this path is logged even
                        ' when debug logging is off.
                        AndExe = True
                    End If


                    Dim RetObj As Object = GetCommandLinebyId(pid)

                    ' Matching is a substring test on the lowercased command line, so a listed
                    ' name anywhere in the arguments also skips the process. An empty command line
                    ' skips too; GetCommandLinebyId returns one when WMI has no row or no readable
                    ' value. Return 0 converts to False.
                    If pid = (procesos.Id) OrElse (String.IsNullOrEmpty(RetObj)) _
                    OrElse (RetObj.ToLower.Contains("conhost.exe") Or RetObj.ToLower.Contains("wmiprvse.exe") _
                    Or RetObj.ToLower.Contains("svchost.exe") Or RetObj.ToLower.Contains("iessetup.exe") _
                    Or RetObj.ToLower.Contains("msiexec.exe") Or RetObj.ToLower.Contains("wuauclt.exe") _
                    Or RetObj.ToLower.Contains("csrss.exe") Or RetObj.ToLower.Contains("poqexec.exe") _
                    Or RetObj.ToLower.Contains("wuapim.exe") Or RetObj.ToLower.Contains("__scriptblock") _
                    Or RetObj.ToLower.Contains("wmiadap.exe") Or RetObj.ToLower.Contains("taskeng.exe") _
                    Or RetObj.ToLower.Contains("antimalware service/executable")) Then
                        Return 0
                    Else
                        If Not RetObj.ToLower.Contains("flexclam.exe") Then

                            Dim jobBackground As Integer = GetPidFromNameExe("FlexClam.exe")
                            Dim jobBackgroundMainManager As Integer = GetPidFromNameExe("FlexClamManager.exe")

                            ' The trim is skipped when pid is the FlexClam.exe or the
                            ' FlexClamManager.exe pid. When skipped, execution leaves the Using
                            ' block and the function returns False.
                            If pid <> jobBackground AndAlso pid <> jobBackgroundMainManager Then

                                Dim NameProduct As String = Trim(GetPathFromProcess(Process.GetProcessById(pid))).ToLower
                                Dim ExcludeProccess As String = GetFactoryString("ExcludeProcess")

                                ' A process whose path holds the configured exclude text is not
                                ' trimmed; with no exclude text set, every process is.
                                If ExcludeProccess = String.Empty OrElse NameProduct.Contains(ExcludeProccess.ToLower) = 0 Then

                                    ' GetProcessById throws if the process has exited, and Handle
                                    ' throws if the process cannot be opened. Both land in the
                                    ' Catch and yield False. Trimmed pages stay in memory or the
                                    ' page file and fault back in when touched, so usage can rise
                                    ' again.
                                    Dim ptrOpenThread As Boolean = SetProcessWorkingSetSize(Process.GetProcessById(pid).Handle, New IntPtr(-1), New IntPtr(-1))
                                    Return ptrOpenThread
                                Else
                                    Return 0
                                End If
                            End If
                        Else
                            Return 0
                        End If
                    End If
                End Using

            Catch ex As Exception
                ' Errors are logged only for a defaulted pid or when debug logging is on.
                ' Otherwise they are swallowed and False is returned.
                If AndExe OrElse GlobalVariables.LogDebug Then
                    Logger.Debug(GlobalVariables.LogApp, "SYSTEM PROCCESS -> ", String.Concat("pid:", CStr(pid), "Error" & vbCrLf, ex.Message), Nothing)
                End If
            End Try

            ' Reached after a caught exception or when the FlexClam check above skips the trim.
            Return False
        End Function

        ''' <summary>
        ''' Getting path open proccess in User32.dll
        ''' </summary>
        ''' <param name="proces"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetPathFromProcess(proces As Process) As String
            Dim DosName As StringBuilder = New StringBuilder(256)
            ' Capacity is passed ByRef, so VB copies the returned character count back into it.
            ' The call's result is not checked, so a failed query is not detected here.
            QueryFullProcessImageName(proces.Handle, 0, DosName, DosName.Capacity)
            Return DosName.ToString()
        End Function

        Public Shared Function GetCommandLinebyId(ByVal processId As Int32) As String
            Dim commandLineSrc As String = String.Empty
            ' The pid is an integer, so concatenating it into the WQL text needs no quoting.
            Dim wmiQueryString As String = String.Concat("SELECT CommandLine FROM Win32_Process WHERE ProcessId = ", processId.ToString())
            Dim searcher As ManagementObjectSearcher = New ManagementObjectSearcher(wmiQueryString)
            ' ProcessId is unique, so at most one row comes back, and with none the result stays
            ' empty. A null CommandLine, which WMI returns for processes whose command line it
            ' cannot read, also becomes empty.
            For Each obj As ManagementObject In searcher.[Get]()
                commandLineSrc = CStr(If(obj("CommandLine"),
                    String.Empty))
            Next
            searcher.Dispose()
            Return commandLineSrc
        End Function

        ''' <summary>
        ''' Getting PID via NameProcessExe
        ''' </summary>
        ''' <param name="name"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GetPidFromNameExe(ByVal name As String) As Integer
            ' Stays 0 when no process matches, and CleanRAM treats 0 as an unset pid.
            Dim pid As Integer = Nothing
            ' GetProcessesByName wants the name without extension, so ".exe" is stripped for the
            ' lookup but kept for the module match.
            For Each proc As Process In Process.GetProcessesByName(Path.GetFileNameWithoutExtension(name))
                ' MainModule throws for processes this one cannot inspect (another user's or a
                ' system process); those are skipped. The match is a case-insensitive substring
                ' test on the module name, and the first match wins.
                Try
                    If InStr(1, proc.MainModule.ModuleName.ToLower, name.ToLower) > 0 Then
                        pid = proc.Id
                        Exit For
                    End If
                Catch ex As Exception
                End Try
            Next
            Return pid
        End Function
    End Class
End Class
