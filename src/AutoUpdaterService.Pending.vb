Partial Public Class AutoUpdaterService
    Public Sub InstallApplication(projectNamee As String, siteName As String, physicalPath As String, virtualPath As String, packageName As String, packageRepoUrl As String, version As String, databaseName As String, additionalData As String, forceInstall As Boolean, Optional prereleaseVersions As Boolean = False) Implements IAutoUpdaterService.InstallApplication
        Throw New ServiceModel.FaultException("AutoUpdaterService.InstallApplication:not available yet")
    End Sub
    Public Sub UpdateNewVersion(projectName As String, siteName As String, currentPhysicalPath As String, currentVirtualPath As String, packageName As String, packageRepoUrl As String, currentVersion As String, newVersion As String, forceUpdate As Boolean, Optional prereleaseVersions As Boolean = False) Implements IAutoUpdaterService.UpdateNewVersion
        Throw New ServiceModel.FaultException("AutoUpdaterService.UpdateNewVersion:not available yet")
    End Sub
    Public Sub setCurrentVersion(projectName As String, siteName As String, currentPhysicalPath As String, currentVirtualPath As String, packageName As String, packageRepoUrl As String, currentVersion As String, newVersion As String, forceUpdate As Boolean) Implements IAutoUpdaterService.setCurrentVersion
        Throw New ServiceModel.FaultException("AutoUpdaterService.setCurrentVersion:not available yet")
    End Sub
End Class
