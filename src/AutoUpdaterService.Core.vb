' Reports the newest package version and the progress of the running operation, and replays an
' interrupted install or update after the service restarts. The constructor loads the shared Cfg,
' which every method here reads. checkUpdateProgress copies progress fields from Cfg, and Restart
' takes the stored operation and its arguments from it. checkVersion queries the package source
' through the NuGet client libraries and turns any failure into a FaultException, so WCF callers
' receive a message and the channel is not faulted.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.ServiceModel
Imports System.Threading
Imports NuGet.Common
Imports NuGet.Packaging
Imports NuGet.Protocol
Imports NuGet.Protocol.Core.Types
Imports NuGet.Versioning

''' <summary>
''' One instance serves every call, so the ServiceHost that OnStart creates can host it.
''' </summary>
<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single)>
Partial Public Class AutoUpdaterService
    Implements IAutoUpdaterService

    ''' <summary>
    ''' Raised when the service must stop itself; ObriviaWindowsService handles it.
    ''' </summary>
    Public Event StopService As StopServiceEventHandler

    ''' <summary>
    ''' Each new instance reloads the shared Cfg, so OnStart must construct the service before it
    ''' reads Cfg.State to decide whether to call Restart.
    ''' </summary>
    Public Sub New()
        Cfg = AutoUpdateServiceConfig.Load()
    End Sub

    ''' <summary>
    ''' Written to the service's log, as ObriviaWindowsService writes.
    ''' </summary>
    Private Shared Sub Log(ByVal str As String, ByVal type As EventLogEntryType)
        ObriviaWindowsService.Log(str, type)
    End Sub

    ''' <summary>
    ''' Called by OnStart when the last run ended in a restart.
    ''' </summary>
    Public Sub Restart()
        Log("WelveTia.Restart:" & Cfg.Operation.ToString(), EventLogEntryType.Information)
        ' RestartArguments is positional, in interface parameter order. For an update, a(0) to
        ' a(7) run from projectName to newVersion and a(8) is the prerelease flag. For an install,
        ' a(0) to a(8) run to additionalData and a(9) is the flag. The force flag comes from Cfg
        ' instead. CBool accepts "True" or "False"; other text throws. eOperationNone does
        ' nothing.
        Dim a As String() = Cfg.RestartArguments
        Select Case Cfg.Operation
            Case AutoUpdateOperation.eOperationUpdateApplication
                UpdateNewVersion(a(0), a(1), a(2), a(3), a(4), a(5), a(6), a(7), Cfg.UpdateForceUpdate, CBool(a(8)))
            Case AutoUpdateOperation.eOperationInstallApplication
                InstallApplication(a(0), a(1), a(2), a(3), a(4), a(5), a(6), a(7), a(8), Cfg.UpdateForceUpdate, CBool(a(9)))
        End Select
    End Sub

    ''' <summary>
    ''' The newest version of packageName in the repository (a NuGet v3 feed or a local folder),
    ''' prereleases only when asked, with its release notes.
    ''' </summary>
    Public Function checkVersion(ByVal packageName As String, ByVal repositoryUrl As String, ByVal currentVersion As String, Optional ByVal prereleaseVersions As Boolean = False) As AutoUpdaterCheckInfo Implements IAutoUpdaterService.checkVersion
        Try
            Dim source As SourceRepository = Repository.Factory.GetCoreV3(repositoryUrl)
            Dim findPackageByIdResource As FindPackageByIdResource = source.GetResource(Of FindPackageByIdResource)
            Dim cache As New SourceCacheContext()
            ' NoCache makes the version list come fresh from the source rather than from a cached
            ' answer.
            cache.NoCache = True
            Dim versions As IEnumerable(Of NuGetVersion) = findPackageByIdResource.GetAllVersionsAsync(packageName, cache, NullLogger.Instance, CancellationToken.None).Result
            ' Max returns Nothing when no version passes the filter. For example, with 1.0.0 and
            ' 1.1.0-beta published and prereleaseVersions False, the result is 1.0.0; with True it
            ' is 1.1.0-beta.
            Dim lastVersion As NuGetVersion = versions.Where(Function(v) prereleaseVersions OrElse Not v.IsPrerelease).Max()
            If lastVersion Is Nothing Then
                Throw New Exception("Package " & packageName & " not found in " & repositoryUrl)
            End If

            Dim info As New AutoUpdaterCheckInfo()
            info.LastVersion = lastVersion.ToNormalizedString()
            Using nupkg As New MemoryStream()
                ' The whole package is downloaded into memory only to read the release notes from
                ' its nuspec.
                findPackageByIdResource.CopyNupkgToStreamAsync(packageName, lastVersion, nupkg, cache, NullLogger.Instance, CancellationToken.None).Wait()
                Using reader As New PackageArchiveReader(nupkg)
                    info.ReleaseNotes = reader.NuspecReader.GetReleaseNotes()
                End Using
            End Using
            Return info
        Catch ex As Exception
            ' Blocking on Result or Wait wraps failures in AggregateException, so the inner
            ' exception is unwrapped to log and report the real message.
            If TypeOf ex Is AggregateException AndAlso ex.InnerException IsNot Nothing Then ex = ex.InnerException
            Log("WelveTia.checkVersion.ERROR:" & ex.ToString(), EventLogEntryType.Error)
            Throw New FaultException("AutoUpdaterService.checkVersion" + ":" + ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Where the running operation is now.
    ''' </summary>
    Public Function checkUpdateProgress() As AutoUpdaterUpdateInfo Implements IAutoUpdaterService.checkUpdateProgress
        ' Copies the Cfg progress fields as they stand at the time of the call; clients poll this
        ' method to follow a running operation.
        Dim info As New AutoUpdaterUpdateInfo()
        info.State = Cfg.State
        info.Status = Cfg.Status
        info.Progress = Cfg.Progress
        info.StatusText = Cfg.StatusText
        info.ErrorMessage = Cfg.ErrorMessage
        Return info
    End Function

    ''' <summary>
    ''' Matches the native Restart Manager RM_PROCESS_INFO layout: inline name buffers of 256 and 64
    ''' characters and a 4-byte BOOL for bRestartable.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)>
    Private Structure RM_PROCESS_INFO
        Public Process As RM_UNIQUE_PROCESS
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=256)>
        Public strAppName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=64)>
        Public strServiceShortName As String
        Public ApplicationType As RM_APP_TYPE
        Public AppStatus As UInteger
        Public TSSessionId As UInteger
        <MarshalAs(UnmanagedType.Bool)>
        Public bRestartable As Boolean
    End Structure

    Private Structure RM_UNIQUE_PROCESS
        Public dwProcessId As Integer
        Public ProcessStartTime As ComTypes.FILETIME
    End Structure

    Public Delegate Sub StopServiceEventHandler()

    Private Structure handleInfo
        Public pid As Integer
        Public name As String
        Public path As String
    End Structure

End Class
