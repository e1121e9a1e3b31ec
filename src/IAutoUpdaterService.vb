' Defines the WCF contract of the update service and the data types it exchanges. It covers
' operations to install, update, switch, delete and uninstall application versions, and queries
' for the newest package version, the installed versions and the progress of the running
' operation. The enums carry explicit values and EnumMember marks, so only the marked values cross
' the wire and each number keeps a fixed meaning. A client starts a long operation with one call
' and then polls checkUpdateProgress for State, Status and Progress.
Imports System.ServiceModel
Imports System.Runtime.Serialization
<ServiceContract(Namespace:="http://OBRIVIA.WelveTias")>
Public Interface IAutoUpdaterService

    ''' <summary>
    ''' Restart replays this call from stored arguments by position, with databaseName and
    ''' additionalData at positions 7 and 8 and the prerelease flag at 9.
    ''' </summary>
    <OperationContract()>
    Sub InstallApplication(projectNamee As String, siteName As String, physicalPath As String, virtualPath As String, packageName As String, packageRepoUrl As String, version As String, databaseName As String, additionalData As String, forceInstall As Boolean, Optional prereleaseVersions As Boolean = False)

    ''' <summary>
    ''' Restart also replays this call by position from stored arguments, so the parameter order
    ''' must stay in step with RestartArguments.
    ''' </summary>
    <OperationContract()>
    Sub UpdateNewVersion(projectName As String, siteName As String, currentPhysicalPath As String, currentVirtualPath As String, packageName As String, packageRepoUrl As String, currentVersion As String, newVersion As String, forceUpdate As Boolean, Optional prereleaseVersions As Boolean = False)

    <OperationContract()>
    Sub deleteVersion(projectName As String, siteName As String, currentPhysicalPath As String, currentVirtualPath As String, packageName As String, currentVersion As String, deletedVersion As String)

    <OperationContract()>
    Sub setCurrentVersion(projectName As String, siteName As String, currentPhysicalPath As String, currentVirtualPath As String, packageName As String, packageRepoUrl As String, currentVersion As String, newVersion As String, forceUpdate As Boolean)

    <OperationContract()>
    Function checkVersion(packageName As String, repositoryUrl As String, currentVersion As String, Optional prereleaseVersions As Boolean = False) As AutoUpdaterCheckInfo

    <OperationContract()>
    Function checkUpdateProgress() As AutoUpdaterUpdateInfo

    <OperationContract()>
    Function getInstalledVersions(projectName As String, packageName As String, repositoryUrl As String, currentVersion As String, currentSite As String, currentVirtualPath As String, Optional prereleaseVersions As Boolean = False) As List(Of VersionInfo)

    <OperationContract()>
    Sub UninstallApplication(projectName As String, siteName As String, physicalPath As String, virtualPath As String, packageName As String, currentVersion As String)

End Interface

<DataContract()>
Public Enum AutoUpdaterState
    <EnumMember()>
    eStateIdle = 0
    <EnumMember()>
    eStateWorking = 1
    <EnumMember()>
    eStateFinishedOk = 2
    <EnumMember()>
    eStateFinishedError = 3
    <EnumMember()>
    eStateWaitingForResponse = 4
    ''' <summary>
    ''' OnStart checks for this state and then calls Restart to replay the interrupted operation.
    ''' </summary>
    <EnumMember()>
    eStateServiceRestarted = 5
End Enum

''' <summary>
''' Not part of the contract; the values rise in the order the step names are listed.
''' </summary>
Friend Enum AutoUpdaterSetCurrentVersionSteps
    stepInit = 0
    stepRenamedCurrentDatabase = 1
    stepRenamedNewDatabase = 2
    stepCopiedCurrentFiles = 3
    stepModifiedCurrentConfig = 4
    stepCopiedNewFiles = 5
    stepModifiedNewConfig = 6
End Enum

<DataContract()>
Public Enum AutoUpdaterStatus
    <EnumMember()>
    eStatusUpdatingService = 0
    <EnumMember()>
    eStatusCheckingPackages = 1
    <EnumMember()>
    eStatusDownloadingVersion = 2
    <EnumMember()>
    eStatusUpdateDatabase = 3
    <EnumMember()>
    eStatusUpdateIIS = 4
    <EnumMember()>
    eStatusFinished = 5
End Enum

<DataContract()>
Public Enum AutoUpdateOperation
    <EnumMember()>
    eOperationNone = 0
    <EnumMember()>
    eOperationInstallApplication = 1
    <EnumMember()>
    eOperationUpdateApplication = 2

End Enum

''' <summary>
''' Returned by checkVersion: LastVersion is the normalized version string, such as 1.0.0, and
''' ReleaseNotes is read from the package nuspec.
''' </summary>
<DataContract()>
Public Class AutoUpdaterCheckInfo
    <DataMember()>
    Public LastVersion As String
    <DataMember()>
    Public ReleaseNotes As String
End Class

''' <summary>
''' What checkUpdateProgress returns: where the running operation is.
''' </summary>
<DataContract()>
Public Class AutoUpdaterUpdateInfo
    <DataMember()>
    Public State As AutoUpdaterState
    <DataMember()>
    Public Status As AutoUpdaterStatus
    <DataMember()>
    Public Progress As Integer
    <DataMember()>
    Public StatusText As String
    <DataMember()>
    Public ErrorMessage As String
End Class

''' <summary>
''' Each entry in the list that getInstalledVersions returns; only DataMember fields are serialized.
''' </summary>
<DataContract()>
Public Class VersionInfo
    <DataMember()>
    Public IsCurrent As Boolean
    <DataMember()>
    Public IsUpdate As Boolean
    <DataMember()>
    Public IsOld As Boolean
    <DataMember()>
    Public IsNew As Boolean
    <DataMember()>
    Public VersionNumber As String
    <DataMember()>
    Public VirtualPath As String
    <DataMember()>
    Public DatabaseName As String
    <DataMember()>
    Public ReleaseNotes As String
End Class
