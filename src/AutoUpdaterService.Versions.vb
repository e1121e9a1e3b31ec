' Lists and removes the side-by-side versions of a web application hosted as IIS applications in
' one site, each version with its own SQL Server databases and a package copy in a local NuGet
' folder feed. Installed versions are found by virtual path: the current one sits at a given path,
' and the others sit at "/" + normalized project name + separator + version, with underscores in
' place of dots. getInstalledVersions pairs these versions with the newest package that
' checkVersion reports. doDeleteVersion, reached through deleteVersion and UninstallApplication,
' removes one version's IIS application, folder, databases and packages. Option Compare Text makes
' every = and <> on strings here case-insensitive, including the version and connection-string
' name matches.
Option Compare Text
Imports System.Configuration
Imports System.Configuration.Install
Imports System.IO
Imports System.ServiceProcess
Imports System.Threading
Imports Microsoft.SqlServer
Imports Microsoft.SqlServer.Dac
Imports Microsoft.SqlServer.Management.Common
Imports Microsoft.SqlServer.Management.Smo
Imports Microsoft.Web.Administration
Imports NuGet.Common
Imports NuGet.Configuration
Imports NuGet.Packaging
Imports NuGet.Packaging.Core
Imports NuGet.Protocol.Core.Types
Imports NuGet.Versioning
Imports Oracle.ManagedDataAccess.Client
Imports System.Net.Http
Imports Newtonsoft.Json
Imports System.Text
Imports System.ServiceModel

Partial Public Class AutoUpdaterService
    Implements IAutoUpdaterService

#Region "Deploy"

#Region "Globals"
    ''' <summary>
    ''' Shared by every instance of the service: doDeleteVersion reads its DataModels and the DAC
    ''' event handlers write its StatusText, so all calls see the same values.
    ''' </summary>
    Friend Shared Cfg As AutoUpdateServiceConfig

#End Region


#Region "Check for updates"
    ''' <summary>
    ''' Builds the list a client sees for one project: the version at currentVirtualPath first, then
    ''' the newer repository package if one is offered and not yet installed, then the other
    ''' installed versions in the order IIS lists them. Side versions are marked old or new by
    ''' comparing each one to currentVersion, not to each other.
    ''' </summary>
    Public Function getInstalledVersions(ByVal projectName As String, ByVal packageName As String, ByVal repositoryUrl As String, ByVal currentVersion As String, ByVal currentSite As String, ByVal currentVirtualPath As String, Optional ByVal prereleaseVersions As Boolean = False) As List(Of VersionInfo) Implements IAutoUpdaterService.getInstalledVersions

        Try

            Dim updateVersion As VersionInfo = Nothing
            Dim currentObriviaVersion As VersionInfo = Nothing
            Dim ListVersioni As New List(Of VersionInfo)

            ' checkVersion supplies the newest version in the repository and its release notes;
            ' only LastVersion and ReleaseNotes are used here.
            Dim updateInfo As AutoUpdaterCheckInfo = checkVersion(packageName, repositoryUrl, currentVersion, prereleaseVersions)

            'Get the list of installed versions on IIS
            Dim ObriviaProjectName As String = NormalizeString(projectName)

            ' Parsed as NuGet versions, so that a prerelease suffix such as "2.2.0-rc1" is compared too.
            Dim RemoteVersion As NuGetVersion = NuGetVersion.Parse(updateInfo.LastVersion)
            Dim VersionLocal As NuGetVersion = NuGetVersion.Parse(currentVersion)

            ' An update entry exists only when the repository is strictly ahead. Remote "2.2.0"
            ' against local "2.1.0" creates one. "2.1.0" against "2.1.0" does not, and neither
            ' does "2.1.0-rc1" against "2.1.0", because a prerelease sorts below its release.
            If RemoteVersion > VersionLocal Then
                updateVersion = New VersionInfo()
                updateVersion.IsUpdate = True
                updateVersion.DatabaseName = ""
                updateVersion.VirtualPath = ""
                updateVersion.VersionNumber = updateInfo.LastVersion
                updateVersion.ReleaseNotes = updateInfo.ReleaseNotes
            End If

            ' Each call opens a fresh ServerManager, so the applications read are those IIS holds
            ' committed at this moment.
            Dim SrvMgr = getServerManager(currentSite)
            Dim ObriviaSite As Site = getSite(SrvMgr, currentSite)

            For Each app In ObriviaSite.Applications
                ' The current version is matched by its whole virtual path, ignoring case, so it
                ' can sit at any path, including one with no version suffix.
                If app.Path.ToLower.Equals(currentVirtualPath.ToLower) Then

                    currentObriviaVersion = New VersionInfo()
                    currentObriviaVersion.IsCurrent = True
                    currentObriviaVersion.VersionNumber = currentVersion
                    currentObriviaVersion.VirtualPath = currentVirtualPath

                    Dim webConfig As ConnectionStringsSection = getConfigurationWebConfig(app).ConnectionStrings
                    For Each constring As ConnectionStringSettings In webConfig.ConnectionStrings
                        ' Only the database name is taken from the web.config, from the entry
                        ' named ConfConnectionString; with no such entry DatabaseName stays unset.
                        If (constring.Name IsNot Nothing) AndAlso constring.Name = "ConfConnectionString" Then
                            Dim csb As SqlClient.SqlConnectionStringBuilder = New SqlClient.SqlConnectionStringBuilder(constring.ConnectionString)
                            csb.TrustServerCertificate = True
                            currentObriviaVersion.DatabaseName = csb.InitialCatalog
                            Exit For
                        End If
                    Next

                    ' Skips the prefix test below, so the current application, whose path may also
                    ' start with the project name, is not listed a second time.
                    Continue For
                End If
                ' Substring(1, ...) skips the leading "/", so for project "Shop" a path such as
                ' "/Shop_2_0_0" matches; the test ignores case and does not check the character
                ' after the name.
                If app.Path.Length >= ObriviaProjectName.Length + 1 AndAlso app.Path.Substring(1, ObriviaProjectName.Length).ToLower.Equals(ObriviaProjectName.ToLower) Then
                    Try
                        Dim OldVersion As New VersionInfo()
                        OldVersion.VirtualPath = app.Path
                        ' The version is whatever follows "/" + name + one separator character,
                        ' with underscores turned back into dots: "/Shop_2_0_0" gives "2.0.0". A
                        ' path that ends right after the name or its separator throws here or at
                        ' the parse below, and the catch logs and skips it.
                        OldVersion.VersionNumber = app.Path.Substring(ObriviaProjectName.Length + 2).Replace("_", ".")

                        Dim webConfig As ConnectionStringsSection = getConfigurationWebConfig(app).ConnectionStrings
                        For Each constring As ConnectionStringSettings In webConfig.ConnectionStrings
                            If (constring.Name IsNot Nothing) AndAlso constring.Name = "ConfConnectionString" Then
                                Dim csb As SqlClient.SqlConnectionStringBuilder = New SqlClient.SqlConnectionStringBuilder(constring.ConnectionString)
                                csb.TrustServerCertificate = True
                                OldVersion.DatabaseName = csb.InitialCatalog

                                Exit For
                            End If
                        Next

                        ' Parsed as a NuGet version, so that "2.2.0-rc1" is listed too. Text that
                        ' is no version throws here, and the entry is logged and left out of the list.
                        Dim versionOldNumber As NuGetVersion = NuGetVersion.Parse(OldVersion.VersionNumber)

                        ' A version equal to the current one counts as new: with current "2.1.0",
                        ' "/Shop_2_0_0" is old and "/Shop_2_2_0" is new.
                        If versionOldNumber < VersionLocal Then
                            OldVersion.IsOld = True
                        Else
                            OldVersion.IsNew = True
                            ' When a side version already carries the repository's number,
                            ' compared as text without case, the update entry is dropped so the
                            ' same version is not listed both as installed and as an update.
                            If updateVersion IsNot Nothing Then
                                'the new version is already present
                                If OldVersion.VersionNumber = updateVersion.VersionNumber Then
                                    updateVersion = Nothing
                                End If
                            End If
                        End If
                        ListVersioni.Add(OldVersion)


                    Catch ex As Exception
                        ' A failure on one application is logged and only that entry is left out;
                        ' the rest of the list is still built.
                        Dim msg As String = "WelveTia.getInstalledVersion" + ".Error checking version at " + app.Path + "." + ex.ToString()
                        Log(msg, EventLogEntryType.Error)
                    End Try
                End If
            Next

            'Rientra nella lista se no il db da eliminare viene cancellato all'update da updatedb
            ListVersioni.Insert(0, currentObriviaVersion)
            ' The update, when present, goes right after the current version and before the side
            ' versions.
            If Not updateVersion Is Nothing Then
                ListVersioni.Insert(1, updateVersion)
            End If
            Return ListVersioni

        Catch ex As Exception
            ' The full exception with its stack trace goes to the event log, while the WCF fault
            ' carries only the message text.
            Dim msg As String = "WelveTia.getInstalledVersion" + ":" + ex.ToString()
            Log(msg, EventLogEntryType.Error)
            Throw New ServiceModel.FaultException("AutoUpdaterService.getInstalledVersions" + ":" + ex.Message)
        End Try

    End Function
    Private Function getServerManager(siteName As String) As ServerManager
        Try
            ' A new ServerManager is created on every call; any error is rethrown as a plain
            ' Exception holding only the original message.
            Return New ServerManager()
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Private Function getSite(srvMgr As ServerManager, siteName As String) As Microsoft.Web.Administration.Site
        Try
            ' A site name that IIS does not know becomes an exception naming the site, rethrown by
            ' the catch with only its message, like any other error.
            If srvMgr.Sites.Item(siteName) Is Nothing Then
                Throw New Exception("AutoUpdaterService.getSite: Site " + siteName + " Not found.")
            End If
            Return srvMgr.Sites.Item(siteName)
        Catch ex As Exception
            Throw New Exception(ex.Message)
        End Try
    End Function

    Private Sub DacService_ProgressChanged(sender As Object, e As DacProgressEventArgs)
        ' Progress text from a DAC operation overwrites the shared Cfg.StatusText.
        Cfg.StatusText = e.Message
    End Sub

    Private Sub DacService_Message(sender As Object, e As Microsoft.SqlServer.Dac.DacMessageEventArgs)
        ' Only plain messages reach the status text; warnings and errors raised through this event
        ' are not copied.
        If e.Message.MessageType = DacMessageType.Message Then
            Cfg.StatusText = e.Message.Message
        End If
    End Sub

    ''' <summary>
    ''' Turns a project name into the form used in IIS paths and database names: accents are
    ''' stripped and every other non-letter, non-digit character becomes "_". For example, "Città
    ''' Nuova" becomes "Citta_Nuova".
    ''' </summary>
    Private Shared Function NormalizeString(s As String) As String
        Dim i As Integer
        Dim sb As System.Text.StringBuilder = New System.Text.StringBuilder()
        ' FormD splits an accented letter into its base letter and a separate combining mark,
        ' which the loop drops; FormC at the end recomposes what remains.
        Dim newText = s.Normalize(System.Text.NormalizationForm.FormD)
        For i = 0 To newText.Length - 1
            Dim c = newText(i)
            'If it's not a diacratic
            If System.Globalization.CharUnicodeInfo.GetUnicodeCategory(c) <> System.Globalization.UnicodeCategory.NonSpacingMark Then
                If Char.IsLetterOrDigit(c) Then
                    sb.Append(c)
                Else
                    'If it's not a letter or a digit(like symbols, punctuation marks and so on) I append "_"
                    sb.Append("_")
                End If
            End If
        Next
        Return sb.ToString().Normalize(System.Text.NormalizationForm.FormC)
    End Function

    ''' <summary>
    ''' The database of a version installed beside the current one: for project "Shop", version
    ''' "1.4.0" and dacpac "Sales", "Shop_1_4_0_Sales"; with no dacpac (the configuration
    ''' database), "Shop_1_4_0".
    ''' </summary>
    Private Shared Function getNewDatabaseName(internalProjectName As String, version As String, dacPacName As String) As String
        ' Only dots are replaced, so a prerelease keeps its hyphen: "2.2.0-rc1" gives
        ' "Shop_2_2_0-rc1".
        Return internalProjectName & "_" & version.Replace(".", "_") & If(String.IsNullOrEmpty(dacPacName), "", "_" & dacPacName)
    End Function

    ''' <summary>
    ''' The database of a version moved aside. It is the name the version had beside the current
    ''' one, so a version moved aside can be made current again and deleted like any other.
    ''' </summary>
    Private Shared Function getOldDatabaseName(internalProjectName As String, version As String, dacPacName As String) As String
        Return getNewDatabaseName(internalProjectName, version, dacPacName)
    End Function
#End Region


#Region "Delete version"
    ''' <summary>
    ''' Public entry that passes forceDelete as False, so the application at currentVirtualPath and
    ''' the version equal to currentVersion cannot be removed through it; any failure reaches the
    ''' client as a fault.
    ''' </summary>
    Public Sub deleteVersion(ByVal projectName As String, ByVal siteName As String, ByVal currentPhysicalPath As String, ByVal currentVirtualPath As String, ByVal packageName As String, ByVal currentVersion As String, ByVal deletedVersion As String) Implements IAutoUpdaterService.deleteVersion
        Try
            doDeleteVersion(projectName, siteName, currentPhysicalPath, currentVirtualPath, packageName, currentVersion, deletedVersion, False)
        Catch ex As Exception
            Throw New ServiceModel.FaultException("AutoUpdaterService.deleteVersion" + ":" + ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Removes every installed version of the project from the site: the application at virtualPath
    ''' and each side application whose path suffix parses as a NuGet version, all with forceDelete
    ''' so the current one and its database go too.
    ''' </summary>
    Public Sub UninstallApplication(ByVal projectName As String, ByVal siteName As String, ByVal physicalPath As String, ByVal virtualPath As String, ByVal packageName As String, ByVal currentVersion As String) Implements IAutoUpdaterService.UninstallApplication

        Dim msg As String = Nothing
        Try
            msg = "WelveTia.UninstallApplication.Enter:projectName={0};siteName={1};currentPhysicalPath={2};currentVirtualPath={3};packageName={4};currentVersion={5}"
            msg = String.Format(msg, projectName, siteName, physicalPath, virtualPath, packageName, currentVersion)
            Log(msg, EventLogEntryType.Information)


            ' Each doDeleteVersion call opens its own ServerManager and commits there, so the
            ' Applications collection enumerated here is not the one removed from during the loop.
            Dim SrvMgr = getServerManager(siteName)
            Dim ObriviaSite As Site = getSite(SrvMgr, siteName)

            Dim ObriviaProjectName As String = NormalizeString(projectName)
            'Delete all versions and the whole project
            For Each app In ObriviaSite.Applications
                If app.Path.ToLower.Equals(virtualPath.ToLower) Then
                    'The current version is hosted in the default website or virtualpath
                    doDeleteVersion(projectName, siteName, physicalPath, virtualPath, packageName, currentVersion, currentVersion, True)

                ElseIf app.Path.Length > ObriviaProjectName.Length + 1 AndAlso app.Path.Substring(1, ObriviaProjectName.Length).ToLower.Equals(ObriviaProjectName.ToLower) Then

                    ' A suffix that NuGet cannot parse leaves that application, its folder and its
                    ' databases in place.
                    Dim OldVersion As String = ""
                    Try
                        OldVersion = app.Path.Substring(ObriviaProjectName.Length + 2).Replace("_", ".")
                        NuGetVersion.Parse(OldVersion)
                    Catch
                        OldVersion = ""
                    End Try

                    If OldVersion.Length > 0 Then
                        ' The first virtual directory gives the folder of that side version.
                        Dim OldPhysicalPath = app.VirtualDirectories.First().PhysicalPath
                        ' Passing the side application's own path as the current path makes
                        ' doDeleteVersion read that application's web.config and match it by its
                        ' own suffix.
                        doDeleteVersion(projectName, siteName, OldPhysicalPath, app.Path, packageName, currentVersion, OldVersion, True)

                    End If
                End If
            Next

            msg = "WelveTia.UninstallApplication.Exit:projectName={0};siteName={1};currentPhysicalPath={2};currentVirtualPath={3};packageName={4};currentVersion={5}"
            msg = String.Format(msg, projectName, siteName, physicalPath, virtualPath, packageName, currentVersion)
            Log(msg, EventLogEntryType.Information)


        Catch ex As Exception
            msg = "WelveTia.UninstallApplication.ERROR:projectName={0};siteName={1};currentPhysicalPath={2};currentVirtualPath={3};packageName={4};currentVersion={5};Exception={6}"
            msg = String.Format(msg, projectName, siteName, physicalPath, virtualPath, packageName, currentVersion, ex.ToString())
            Log(msg, EventLogEntryType.Error)
            Throw New ServiceModel.FaultException("AutoUpdaterService.UninstallApplication" + ":" + ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Finds the first application of the project whose version equals deletedVersion, removes it
    ''' from IIS, deletes its folder, drops its configuration and data model databases, and removes
    ''' its package from the local feed. Without forceDelete, both the application at
    ''' currentVirtualPath and the version equal to currentVersion are protected.
    ''' </summary>
    Private Sub doDeleteVersion(ByVal projectName As String, ByVal siteName As String, ByVal currentPhysicalPath As String, ByVal currentVirtualPath As String,
                ByVal packageName As String, ByVal currentVersion As String, ByVal deletedVersion As String, ByVal forceDelete As Boolean)
        Dim msg As String = Nothing
        Try
            msg = "WelveTia.deleteVersion.Enter:projectName={0};siteName={1};currentPhysicalPath={2};currentVirtualPath={3};packageName={4};currentVersion={5};deletedersion={6}"
            msg = String.Format(msg, projectName, siteName, currentPhysicalPath, currentVirtualPath, packageName, currentVersion, deletedVersion)
            Log(msg, EventLogEntryType.Information)


            Dim SrvMgr = getServerManager(siteName)
            Dim ObriviaSite As Site = getSite(SrvMgr, siteName)
            Dim ObriviaProjectName As String = NormalizeString(projectName)

            'Serve qui l'app corrente perché se no se doDeleteVersion chiamato da Update va a cancellare anche il DB corrente che invece ha appena modifcato e va mantenuto
            Dim deletedFound As Boolean = False
            Dim ConnStr As String = ""
            ' ConnStr is read from the application at currentVirtualPath before anything is
            ' removed; it is used below to load data model settings.
            Dim currentApp As Microsoft.Web.Administration.Application = ObriviaSite.Applications(currentVirtualPath)

            Dim webConfig As ConnectionStringsSection = getConfigurationWebConfig(currentApp).ConnectionStrings
            For Each constring As ConnectionStringSettings In webConfig.ConnectionStrings
                If (constring.Name IsNot Nothing) AndAlso constring.Name = "ConfConnectionString" Then
                    ConnStr = constring.ConnectionString
                    Exit For
                End If
            Next

            'Delete all versions and the whole project
            For Each app In ObriviaSite.Applications
                'Else if the path is the version folder <FixProjectName>__version of a version less or equals than the current version
                'If the version is found proceed with old version deleting
                If (forceDelete Or app.Path <> currentVirtualPath) Then
                    ' A candidate is either the application at currentVirtualPath or one whose
                    ' path starts with "/" + normalized name, both compared without case.
                    If app.Path.ToLower.Equals(currentVirtualPath.ToLower) OrElse (app.Path.Length >= ObriviaProjectName.Length + 1 AndAlso app.Path.Substring(1, ObriviaProjectName.Length).ToLower.Equals(ObriviaProjectName.ToLower)) Then

                        Dim OldVersion As String = ""
                        Try
                            OldVersion = app.Path.Substring(ObriviaProjectName.Length + 2).Replace("_", ".")
                            NuGetVersion.Parse(OldVersion)
                        Catch
                            OldVersion = ""
                            ' When the current application's path has no parsable version, as with
                            ' "/" or "/Shop", it is taken to hold deletedVersion, but only under
                            ' forceDelete.
                            If app.Path.ToLower.Equals(currentVirtualPath.ToLower) Then
                                If forceDelete Then
                                    OldVersion = deletedVersion
                                End If
                            End If
                        End Try

                        ' And binds tighter than Or, so this reads: version matches, and either
                        ' the call is forced or neither the requested version nor this one is
                        ' current. With current "2.1.0", asking for "2.0.0" matches "/Shop_2_0_0",
                        ' while asking for "2.1.0" without force matches nothing and ends in
                        ' "Version not found".
                        If (OldVersion = deletedVersion AndAlso (forceDelete Or currentVersion <> deletedVersion And OldVersion <> currentVersion)) Then

                            Dim OldPhysicalPath As String = app.VirtualDirectories.First().PhysicalPath

                            If Not OldPhysicalPath.EndsWith("\") Then
                                OldPhysicalPath = OldPhysicalPath + "\"
                            End If

                            If Not currentPhysicalPath.EndsWith("\") Then
                                currentPhysicalPath = currentPhysicalPath + "\"
                            End If

                            deletedFound = True

                            ' By default the database follows the side-by-side naming, e.g.
                            ' "Shop_2_0_0".
                            Dim DbName As String = getOldDatabaseName(ObriviaProjectName, OldVersion, "")

                            Dim MasterConnString As String = Nothing
                            Dim webConfigApp As ConnectionStringsSection = getConfigurationWebConfig(app).ConnectionStrings
                            For Each constring As ConnectionStringSettings In webConfigApp.ConnectionStrings
                                If (constring.Name IsNot Nothing) AndAlso constring.Name = "ConfConnectionString" Then
                                    MasterConnString = constring.ConnectionString
                                    Dim csb As SqlClient.SqlConnectionStringBuilder = New SqlClient.SqlConnectionStringBuilder(MasterConnString)
                                    csb.TrustServerCertificate = True
                                    ' When the current version itself is forced out, its database
                                    ' is the one named in its own web.config rather than the
                                    ' versioned name.
                                    If forceDelete And currentVersion = deletedVersion Then
                                        DbName = csb.InitialCatalog
                                    End If
                                    ' The drop runs over a connection to master on the same
                                    ' server, so the session is not using the database it removes.
                                    csb.InitialCatalog = "master"
                                    MasterConnString = csb.ConnectionString
                                    Exit For
                                Else
                                    Continue For
                                End If
                            Next


                            'Importante il controllo sulla non nullità perché viene fatta una chiamata interna in fase di update
                            If Cfg.DataModels Is Nothing Then
                                ' Settings come from the connection string read before the loop;
                                ' once loaded, they are reused.
                                loadDataModelsConfig(ConnStr, siteName, currentVirtualPath)
                            End If

                            ' The IIS application is committed away first; if deleting the folder
                            ' or a database then throws, it stays removed and the error reaches
                            ' the caller as a fault.
                            ObriviaSite.Applications.Remove(app)
                            SrvMgr.CommitChanges()

                            deleteDirectoryAbsolute(OldPhysicalPath)

                            doDeleteDatabase(MasterConnString, DbName)
                            ' Each data model flagged UpdateDataModel has its own versioned
                            ' database, e.g. "Shop_2_0_0_Sales", dropped through that model's own
                            ' master connection.
                            For Each dataModel As ObriviaDataModel In Cfg.DataModels
                                If dataModel.UpdateDataModel Then
                                    Dim dataModelDbName As String = getOldDatabaseName(ObriviaProjectName, OldVersion, dataModel.DacPacName)
                                    doDeleteDatabase(dataModel.MasterConnectionString, dataModelDbName)
                                End If
                            Next

                            Dim realVersion As NuGetVersion = Nothing
                            Dim lastVersion As NuGetVersion = Nothing
                            ' The local feed is the packages folder beside the service, addressed
                            ' as a file URL with forward slashes.
                            Dim nugetSource As PackageSource = New PackageSource("file://" + Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "packages").Replace("\", "/"))
                            Dim providers As List(Of Lazy(Of INuGetResourceProvider)) = New List(Of Lazy(Of INuGetResourceProvider))()
                            providers.AddRange(Repository.Provider.GetCoreV3()) ' Add v3 API support
                            Dim source As SourceRepository = New SourceRepository(nugetSource, providers)

                            If deletedVersion <> "" Then
                                lastVersion = NuGetVersion.Parse(deletedVersion)

                                Dim findPackageByIdResource As FindPackageByIdResource = source.GetResource(Of FindPackageByIdResource)
                                Using cache As New SourceCacheContext()
                                    cache.NoCache = True
                                    ' .Result blocks until the feed's version list is read;
                                    ' NoCache makes it read the folder again instead of a cached
                                    ' list.
                                    Dim versions As IEnumerable(Of NuGetVersion) = findPackageByIdResource.GetAllVersionsAsync(packageName, cache, NullLogger.Instance, Threading.CancellationToken.None).Result
                                    If versions IsNot Nothing Then
                                        'Restituisce la pirma versione uguale o inferiore a quella indicata, non la indicata
                                        realVersion = versions.Where(Function(v) v <= lastVersion).Max()
                                        If realVersion IsNot Nothing Then
                                            Dim updateres As PackageUpdateResource = source.GetResource(Of PackageUpdateResource)
                                            ' The delete uses no API key and confirms itself,
                                            ' removing the chosen version from the local feed.
                                            updateres.Delete(packageName, realVersion.ToString(), Function(s) Nothing, Function(s) True, False, NullLogger.Instance)
                                        End If
                                    End If
                                End Using
                            End If

                            ' The extracted package folders for the version and its "-rc" variant
                            ' are removed as well, e.g. "packages\Pkg.2.0.0\" and
                            ' "packages\Pkg.2.0.0-rc\".
                            Dim UpdateOnLocalPackagePath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "packages\" & packageName & "." & deletedVersion & "\")
                            Dim UpdateOnLocalPackagePathRc = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "packages\" & packageName & "." & deletedVersion & "-rc\")
                            Dim LocalPackagesRoot = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "packages")
                            ' IsInsideFolder keeps the delete under the packages folder even if
                            ' packageName or deletedVersion contains ".." segments.
                            If IsInsideFolder(LocalPackagesRoot, UpdateOnLocalPackagePath) Then
                                deleteDirectoryAbsolute(UpdateOnLocalPackagePath)
                            End If
                            If IsInsideFolder(LocalPackagesRoot, UpdateOnLocalPackagePathRc) Then
                                deleteDirectoryAbsolute(UpdateOnLocalPackagePathRc)
                            End If

                            ' Only the first matching application is removed per call.
                            Exit For
                        End If
                    End If
                End If
            Next
            ' Reached when no application matched, including a request for the protected current
            ' version; the catch logs it and turns it into a fault.
            If Not deletedFound Then
                Throw New Exception("Version not found")
            End If

            msg = "WelveTia.deleteVersion.Exit:projectName={0};siteName={1};currentPhysicalPath={2};currentVirtualPath={3};packageName={4};currentVersion={5};deletedersion={6}"
            msg = String.Format(msg, projectName, siteName, currentPhysicalPath, currentVirtualPath, packageName, currentVersion, deletedVersion)
            Log(msg, EventLogEntryType.Information)

        Catch ex As Exception
            msg = "WelveTia.deleteVersion.ERROR:projectName={0};siteName={1};currentPhysicalPath={2};currentVirtualPath={3};packageName={4};currentVersion={5};deletedersion={6};Exception={7}"
            msg = String.Format(msg, projectName, siteName, currentPhysicalPath, currentVirtualPath, packageName, currentVersion, deletedVersion, ex.ToString())
            Log(msg, EventLogEntryType.Error)
            Throw New ServiceModel.FaultException("AutoUpdaterService.deleteVersion" + ":" + ex.Message)

        End Try
    End Sub

#End Region

    ''' <summary>
    ''' True only when candidate resolves strictly below baseFolder. The root gets exactly one
    ''' trailing separator, so "C:\svc\packages2" is not inside "C:\svc\packages". The length test
    ''' rejects the root itself, e.g. "C:\svc\packages\".
    ''' </summary>
    Private Shared Function IsInsideFolder(ByVal baseFolder As String, ByVal candidate As String) As Boolean
        Dim root As String = Path.GetFullPath(baseFolder).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
        Dim full As String = Path.GetFullPath(candidate)
        Return full.StartsWith(root, StringComparison.OrdinalIgnoreCase) AndAlso full.TrimEnd(Path.DirectorySeparatorChar).Length > root.Length
    End Function

    ''' <summary>
    ''' Drops one database through SMO. Refresh reloads the database list before the Contains check,
    ''' a missing name does nothing, and KillDatabase ends open connections before dropping. Any
    ''' error is logged and raised as a fault labelled deleteVersion, whichever caller it came from.
    ''' </summary>
    Private Sub doDeleteDatabase(ByVal connectionString As String, ByVal DbName As String)
        Dim msg As String = Nothing
        Try
            Using sqlConn As SqlClient.SqlConnection = New SqlClient.SqlConnection(connectionString)
                Dim serverConnection As ServerConnection = New ServerConnection(sqlConn)
                Dim server As Server = New Server(serverConnection)
                server.Databases.Refresh()
                If server.Databases.Contains(DbName) Then
                    server.KillDatabase(DbName)
                End If

            End Using
        Catch ex As Exception
            msg = "WelveTia.doDeleteDatabase.ERROR:DbName={0};Exception={1}"
            msg = String.Format(msg, DbName, ex.ToString())
            Log(msg, EventLogEntryType.Error)
            Throw New ServiceModel.FaultException("AutoUpdaterService.deleteVersion" + ":" + ex.Message)

        End Try
    End Sub

#End Region

End Class
