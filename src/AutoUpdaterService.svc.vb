' Moves and deletes folders with retries, and once the retries run out it ends the processes that
' hold handles under the folder and makes one last attempt. moveDirectoryAbsolute and
' deleteDirectoryAbsolute both fall back to endLockingProcesses. That method gets one entry per
' process from getFileHandles, which parses the output of handle.exe, and then kills each process
' locally or through WMI. Retry counts and delays come from My.Settings, and every final failure
' is written to the event log and rethrown. Option Compare Text makes = comparisons on strings,
' such as the machine-name check, ignore case.
Option Compare Text

Imports System.Data.SqlClient
Imports System.Net.Http
Imports System.Web
Imports Microsoft.Web.Administration
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports NuGet.Common
Imports NuGet.Configuration
Imports NuGet.Packaging
Imports NuGet.Protocol
Imports NuGet.Protocol.Core.Types
Imports NuGet.Versioning
Imports System.Configuration
Imports System.Data.Common
Imports System.IO
Imports System.Net.Mail
Imports System.Runtime.InteropServices
Imports System.ServiceModel
Imports System.ServiceProcess
Imports System.Threading
Imports System.Web.Configuration

Partial Public Class AutoUpdaterService

    ''' <summary>
    ''' Moves originPath to destPath, or merges it into destPath when that folder already exists;
    ''' the merge only copies, so originPath stays on disk in that case.
    ''' </summary>
    Private Sub moveDirectoryAbsolute(originPath As String, destPath As String)

        Dim s As String = Nothing
        Try
            Try
                Dim retryNumber As Integer = 0
                Dim success As Boolean = False
                ' With IOOperationRetryNumber set to 3, failures one to three sleep and try again,
                ' and the fourth failure sleeps and then rethrows to the handler below, so there
                ' are at most four attempts.
                Do
                    Try
                        If Directory.Exists(destPath) Then
                            CopyAll(New DirectoryInfo(originPath), New DirectoryInfo(destPath))
                        Else
                            Directory.Move(originPath, destPath)
                        End If

                        success = True
                    Catch ex2 As Exception
                        retryNumber += 1
                        Thread.Sleep(My.Settings.IOOperationDelayMilliSeconds)
                        If retryNumber > My.Settings.IOOperationRetryNumber Then
                            Throw ex2
                        End If
                    End Try
                Loop Until success

            Catch ex As Exception
                ' When the retries are exhausted, the processes that lock the origin are ended,
                ' and the text listing them becomes the start of the final error message.
                s = endLockingProcesses(originPath, "AutoUpdaterService.deleteDirectoryAbsolute.Error trying to move directory " & originPath & " to " & destPath)

                Try
                    ' Gives the ended processes time to release their handles before the single
                    ' last attempt.
                    Thread.Sleep(2000)
                    If Directory.Exists(destPath) Then
                        CopyAll(New DirectoryInfo(originPath), New DirectoryInfo(destPath))
                    Else
                        Directory.Move(originPath, destPath)
                    End If
                Catch ex1 As Exception
                    ' The message uses ex, the error from the retry loop, rather than ex1 from the
                    ' last attempt.
                    Throw New Exception(s & ex.Message)
                End Try

            End Try

        Catch ex As Exception
            ' Every failure in this method ends here, so it is logged with the full exception and
            ' then rethrown to the caller.
            s = "WelveTia.moveDirectoryAbsolute.OriginPath={0}.DestinationPath={1}.Error:{2}"
            s = String.Format(s, originPath, destPath, ex.ToString())
            Log(s, EventLogEntryType.Error)
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Deletes a folder with the same retries and handling of locking processes as
    ''' moveDirectoryAbsolute. A folder that isn't there is no error.
    ''' </summary>
    Private Sub deleteDirectoryAbsolute(path As String)

        Dim s As String = Nothing
        Try
            Try
                Dim retryNumber As Integer = 0
                ' The condition is checked before each try, so a missing folder returns at once,
                ' and a folder that vanishes after a failed try also ends the loop.
                Do Until Not Directory.Exists(path)
                    Try
                        Directory.Delete(path, True)
                    Catch ex2 As Exception
                        retryNumber += 1
                        Thread.Sleep(My.Settings.IOOperationDelayMilliSeconds)
                        If retryNumber > My.Settings.IOOperationRetryNumber Then
                            Throw ex2
                        End If
                    End Try
                Loop

            Catch ex As Exception
                s = endLockingProcesses(path, "AutoUpdaterService.deleteDirectoryAbsolute.Error trying to delete directory " & path)

                Try
                    Thread.Sleep(2000)
                    Directory.Delete(path, True)
                Catch ex1 As Exception
                    Throw New Exception(s & ex.Message)
                End Try

            End Try

        Catch ex As Exception
            s = "WelveTia.deleteDirectoryAbsolute.Path={0}.Error:{1}"
            s = String.Format(s, path, ex.ToString())
            Log(s, EventLogEntryType.Error)
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Copies a folder's files and subfolders into a folder that exists, replacing files of the
    ''' same name.
    ''' </summary>
    Private Sub CopyAll(source As DirectoryInfo, target As DirectoryInfo)
        For Each fi As FileInfo In source.GetFiles()
            ' True overwrites files of the same name that are already in the target.
            fi.CopyTo(Path.Combine(target.FullName, fi.Name), True)
        Next
        For Each sourceSubDir As DirectoryInfo In source.GetDirectories()
            ' CreateSubdirectory returns the folder even when it already exists, so the recursion
            ' merges into existing subfolders as well.
            CopyAll(sourceSubDir, target.CreateSubdirectory(sourceSubDir.Name))
        Next
    End Sub

    ''' <summary>
    ''' Lists the processes that hold handles under path, logs them after message, and ends them.
    ''' Returns the list as text.
    ''' </summary>
    Private Function endLockingProcesses(path As String, message As String) As String
        Dim s As String = ""

        Dim fileHandles = getFileHandles(path, True)
        For Each handle In fileHandles
            ' Builds one line per process, because getFileHandles already keeps a single entry for
            ' each pid.
            s += "Process " + handle.pid.ToString() + " (" + handle.name + ") locks " + handle.path + vbCrLf
        Next
        Log(message & ".getFileHandles Info=" & s, EventLogEntryType.Warning)

        For Each handle In fileHandles
            Dim lockingProcess As Process = Process.GetProcessById(handle.pid)
            ' A MachineName of "." marks a process on this computer; any other process is ended by
            ' name through WMI.
            If lockingProcess.MachineName = "." Then
                localProcessKill(lockingProcess)
            Else
                remoteProcessKill(lockingProcess.MachineName, "", "", lockingProcess.ProcessName)
            End If
        Next
        Return s
    End Function

    ''' <summary>
    ''' Runs handle.exe on filePath and turns each output line that contains "pid:" into a
    ''' handleInfo. It leaves out the current process, and leaves out w3wp processes when
    ''' IncludeW3wp is False.
    ''' </summary>
    Private Function getFileHandles(filePath As String, IncludeW3wp As Boolean) As List(Of handleInfo)


        Dim myProcess As Process = Nothing
        Try
            Dim currentProcessId As Integer = Process.GetCurrentProcess().Id
            Dim myProcessInfo As ProcessStartInfo = New ProcessStartInfo()
            myProcessInfo.FileName = "handle.exe"
            ' The trailing backslash is trimmed before the path is passed as the search argument.
            myProcessInfo.Arguments = "-accepteula " & filePath.TrimEnd("\"c)
            myProcessInfo.UseShellExecute = False
            myProcessInfo.RedirectStandardOutput = True
            myProcessInfo.CreateNoWindow = True
            myProcess = New Process()
            myProcess.StartInfo = myProcessInfo
            myProcess.Start()
            Dim fileHandles As List(Of handleInfo) = New List(Of handleInfo)()

            Do Until myProcess.StandardOutput.EndOfStream
                Dim s As String = myProcess.StandardOutput.ReadLine()

                If s.Length > 0 AndAlso s.Contains("pid:") Then
                    Dim handle As handleInfo
                    ' For a line such as "app.exe pid: 1234 type: File 1F4: C:\x\y", this gives
                    ' name "app.exe", then pid 1234, and the cut after the first colon that
                    ' follows "type:" gives path "C:\x\y".
                    handle.name = s.Substring(0, s.IndexOf("pid:")).Trim()
                    s = s.Substring(s.IndexOf("pid:") + 4).TrimStart()
                    handle.pid = CInt(s.Substring(0, s.IndexOf("type:")).Trim())
                    s = s.Substring(s.IndexOf("type:") + 5).TrimStart()
                    s = s.Substring(s.IndexOf(":") + 1).Trim()
                    handle.path = s
                    Dim alreadyListed As Boolean = False

                    ' Keeps only one entry per pid, holding the shortest path reported for it; a
                    ' longer or equal path leaves the entry unchanged.
                    For i As Integer = 0 To fileHandles.Count - 1
                        Dim listed As handleInfo = fileHandles(i)
                        If listed.pid = handle.pid Then
                            alreadyListed = True
                            ' handleInfo is a structure, so a changed copy has to be written back
                            ' into the list.
                            If handle.path.Length >= listed.path.Length Then Exit For
                            listed.path = handle.path
                            fileHandles(i) = listed
                            Exit For
                        End If

                    Next

                    ' Or evaluates both sides, which is harmless here because neither side has
                    ' side effects.
                    If Not alreadyListed AndAlso handle.pid <> currentProcessId AndAlso (IncludeW3wp Or Not handle.name.ToLower().Contains("w3wp")) Then
                        fileHandles.Add(handle)
                    End If
                End If
            Loop

            Return fileHandles
        Catch ex As Exception
            Throw ex
        Finally
            If myProcess IsNot Nothing Then
                myProcess.Dispose()
            End If
        End Try

    End Function

    Private Sub localProcessKill(p As Process)
        Try
            Log("AutoUpdaterService.localProcessKill.Killing process:" & p.ToString(), EventLogEntryType.Information)
            p.Kill()
            Log("AutoUpdaterService.localProcessKill.Killed process:" & p.ToString(), EventLogEntryType.Information)
        Catch ex As Exception
            Log("AutoUpdaterService.localProcessKill.Error:" & ex.ToString(), EventLogEntryType.Error)
        End Try
    End Sub

    Private Sub remoteProcessKill(computerName As String, fullUserName As String, pword As String, processName As String)
        Try
            Dim oConnOptions As New System.Management.ConnectionOptions
            oConnOptions.Username = fullUserName
            oConnOptions.Password = pword

            Dim oMgmtScope As New System.Management.ManagementScope("\\" & computerName & "\root\cimv2", oConnOptions)
            ' Doubles backslashes and escapes single quotes so the name fits inside the quoted WQL
            ' string literal.
            Dim safeProcessName As String = If(processName, "").Replace("\", "\\").Replace("'", "\'")
            Dim query As New System.Management.SelectQuery("select * from Win32_process where name = '" + safeProcessName + "'")
            Using searcher As New System.Management.ManagementObjectSearcher(oMgmtScope, query)

                ' Every process with that name on the remote machine is terminated, not only the
                ' one that holds the handle.
                For Each obj As System.Management.ManagementObject In searcher.Get
                    Dim s As String = obj.ToString
                    Log("AutoUpdaterService.remoteProcessKill.Terminating process:" & s, EventLogEntryType.Information)
                    ' Calls the Terminate method of the Win32_Process WMI class.
                    obj.InvokeMethod("Terminate", Nothing)
                    obj.Dispose()
                    Log("AutoUpdaterService.remoteProcessKill.Terminating process:" & s, EventLogEntryType.Information)
                Next

            End Using
        Catch ex As Exception
            Log("AutoUpdaterService.remoteProcessKill.Error:" & ex.ToString(), EventLogEntryType.Error)
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Opens an IIS application's Web.config outside the running site by mapping the physical
    ''' folder of its first virtual directory as the root "/".
    ''' </summary>
    Private Function getConfigurationWebConfig(app As Application) As System.Configuration.Configuration

        Dim f As New FileInfo(app.VirtualDirectories.First.PhysicalPath + "\Web.config")
        Dim vdm As New VirtualDirectoryMapping(f.DirectoryName, True, f.Name)
        'Open the Web.config file with the given file mapping.
        Dim wcfm As WebConfigurationFileMap = New WebConfigurationFileMap()
        wcfm.VirtualDirectories.Add("/", vdm)

        Return WebConfigurationManager.OpenMappedWebConfiguration(wcfm, "/")

    End Function

    ''' <summary>
    ''' The values match the application types of the Windows Restart Manager API.
    ''' </summary>
    Private Enum RM_APP_TYPE
        RmUnknownApp = 0
        RmMainWindow = 1
        RmOtherWindow = 2
        RmService = 3
        RmExplorer = 4
        RmConsole = 5
        RmCritical = 1000
    End Enum

End Class
