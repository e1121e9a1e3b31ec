Option Compare Text

Imports System.Configuration
Imports System.IO
Imports System.ServiceModel
Imports System.Threading
Imports Microsoft.Web.Administration
Imports NuGet.Common
Imports NuGet.Packaging
Imports NuGet.Protocol
Imports NuGet.Protocol.Core.Types
Imports NuGet.Versioning

''' <summary>
''' The long operations. Each public call records the operation in Cfg and returns; the work runs
''' in a worker thread, which reports through Cfg until it ends in eStateFinishedOk,
''' eStateFinishedError (with ErrorMessage and ErrorTrace) or eStateWaitingForResponse.
''' </summary>
Partial Public Class AutoUpdaterService

    ''' <summary>
    ''' Runs the service's long operations: an update installed beside the current version, a fresh
    ''' install, and a switch of the current version. Each public entry logs its arguments and hands
    ''' a closure to startOperation, which resets the shared Cfg and runs the closure on a
    ''' background thread, so the call returns while callers poll checkUpdateProgress. The update
    ''' and install workers first let updateService replace the service itself; when it does, they
    ''' return and Restart later replays the same call from RestartArguments. Otherwise they
    ''' download the package, prepare databases and IIS, and end in finishOperation, waitForResponse
    ''' or an exception that the worker records in Cfg.
    ''' </summary>
    Private Sub startOperation(operation As AutoUpdateOperation, forceUpdate As Boolean, work As Action)
        Cfg.Operation = operation
        Cfg.UpdateForceUpdate = forceUpdate
        Cfg.ErrorMessage = ""
        Cfg.ErrorTrace = ""
        Cfg.StatusText = ""
        Cfg.Progress = 0
        Cfg.UpdateBackupProgress = 0
        Cfg.Status = AutoUpdaterStatus.eStatusUpdatingService
        ' State goes last because only its setter saves; the fields set above are plain fields and
        ' reach the file in this one write, so a restart never reads a new State with the last
        ' run's error or progress.
        Cfg.State = AutoUpdaterState.eStateWorking
        Dim worker As New Thread(
            Sub()
                Try
                    work()
                Catch ex As Exception
                    ' The service stopping itself to update ends the worker here.
                    If TypeOf ex Is ThreadAbortException Then Return
                    ' Task.Result and Wait wrap failures in AggregateException, so the inner
                    ' exception is unwrapped to report the real message and trace.
                    If TypeOf ex Is AggregateException AndAlso ex.InnerException IsNot Nothing Then ex = ex.InnerException
                    Log("WelveTia." & operation.ToString() & ".ERROR:" & ex.ToString(), EventLogEntryType.Error)
                    Cfg.ErrorMessage = ex.Message
                    Cfg.ErrorTrace = ex.ToString()
                    ' As in startOperation, State is assigned after the other fields so the save
                    ' it triggers persists ErrorMessage and ErrorTrace with eStateFinishedError.
                    Cfg.Status = AutoUpdaterStatus.eStatusFinished
                    Cfg.Progress = 100
                    Cfg.StatusText = ""
                    Cfg.State = AutoUpdaterState.eStateFinishedError
                End Try
            End Sub)
        ' A background thread does not keep the process alive, so stopping the service is never
        ' held up by a running operation.
        worker.IsBackground = True
        worker.Start()
    End Sub

    Private Sub finishOperation()
        ' Status, Progress and StatusText are plain fields; setting State last saves them together
        ' with eStateFinishedOk.
        Cfg.Status = AutoUpdaterStatus.eStatusFinished
        Cfg.Progress = 100
        Cfg.StatusText = ""
        Cfg.State = AutoUpdaterState.eStateFinishedOk
    End Sub

    ''' <summary>
    ''' Puts Cfg in eStateWaitingForResponse with the question for the caller, who answers by
    ''' calling again with forceUpdate.
    ''' </summary>
    Private Sub waitForResponse(message As String)
        ' Status and Progress keep the values the worker had reached, so a poller sees where the
        ' operation paused. The worker must return right after this, since the answer arrives as a
        ' new call that starts the operation over with forceUpdate stored in
        ' Cfg.UpdateForceUpdate.
        Cfg.StatusText = message
        Cfg.State = AutoUpdaterState.eStateWaitingForResponse
    End Sub

    ''' <summary>
    ''' Downloads version of packageName from the repository into the service's local feed and
    ''' unpacks it under packages\Id.Version\. Returns the packages folder.
    ''' </summary>
    Private Function downloadPackage(packageName As String, packageRepoUrl As String, version As String, prereleaseVersions As Boolean) As String
        Cfg.Status = AutoUpdaterStatus.eStatusCheckingPackages
        Cfg.StatusText = "Checking packages"
        Dim source As SourceRepository = Repository.Factory.GetCoreV3(packageRepoUrl)
        Dim findPackageByIdResource As FindPackageByIdResource = source.GetResource(Of FindPackageByIdResource)
        Dim cache As New SourceCacheContext()
        cache.NoCache = True
        ' A version that does not parse throws here, before anything is downloaded or deleted.
        Dim wanted As NuGetVersion = NuGetVersion.Parse(version)
        Dim versions As IEnumerable(Of NuGetVersion) = findPackageByIdResource.GetAllVersionsAsync(packageName, cache, NullLogger.Instance, CancellationToken.None).Result
        ' Both a missing version and a prerelease asked for without prereleaseVersions fail: for
        ' example "2.1.0-beta" with prereleaseVersions False throws even when the feed holds it.
        If Not versions.Contains(wanted) OrElse (wanted.IsPrerelease AndAlso Not prereleaseVersions) Then
            Throw New Exception("Version " & version & " of package " & packageName & " not found in " & packageRepoUrl)
        End If

        Cfg.Status = AutoUpdaterStatus.eStatusDownloadingVersion
        Cfg.StatusText = "Downloading version " & version
        Cfg.Progress = 10
        Dim packagesPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "packages")
        ' The folder name is built from version as the caller passed it, so callers must rebuild
        ' the same name from the same string to find the unpacked files.
        Dim packagePath As String = Path.Combine(packagesPath, packageName & "." & version)
        ' Clearing the folder first keeps files of an earlier download of the same version from
        ' mixing with this one.
        deleteDirectoryAbsolute(packagePath)
        Directory.CreateDirectory(packagePath)
        Dim nupkgPath As String = Path.Combine(packagePath, packageName & "." & version & ".nupkg")
        Using nupkg As FileStream = File.Create(nupkgPath)
            findPackageByIdResource.CopyNupkgToStreamAsync(packageName, wanted, nupkg, cache, NullLogger.Instance, CancellationToken.None).Wait()
        End Using
        Using reader As New PackageArchiveReader(nupkgPath)
            ' Only content/ and lib/ entries are extracted, each keeping its path inside the
            ' archive, so packages\Id.Version\content and lib mirror the package layout that
            ' copySiteFiles and updateService read.
            For Each f As String In reader.GetFiles().Where(Function(x) x.StartsWith("content/") OrElse x.StartsWith("lib/"))
                reader.ExtractFile(f, Path.Combine(packagePath, f), NullLogger.Instance)
            Next
        End Using
        Cfg.Progress = 20
        Return packagesPath
    End Function

    ''' <summary>
    ''' When the repository holds a version of the service's own package (ServicePackageName) newer
    ''' than the running one, puts its lib\net472 files into the service's folder, the running ones
    ''' moved aside as *.old, records the operation's arguments for Restart and stops the service:
    ''' True. Otherwise False, and the operation goes on.
    ''' </summary>
    Private Function updateService(packageRepoUrl As String, prereleaseVersions As Boolean, ParamArray arguments As String()) As Boolean
        Cfg.Status = AutoUpdaterStatus.eStatusUpdatingService
        Cfg.StatusText = "Checking for a new version of the service"
        Dim info As AutoUpdaterCheckInfo
        Try
            ' A failing version check is not an error for the operation: the service keeps its
            ' current version and the install or update goes on.
            info = checkVersion(My.Settings.ServicePackageName, packageRepoUrl, "", prereleaseVersions)
        Catch ex As FaultException
            Return False
        End Try
        If NuGetVersion.Parse(info.LastVersion).Version <= Reflection.Assembly.GetExecutingAssembly().GetName().Version Then Return False

        ' The same info.LastVersion string is used to rebuild the package folder name below,
        ' matching the name downloadPackage created.
        Dim packagesPath As String = downloadPackage(My.Settings.ServicePackageName, packageRepoUrl, info.LastVersion, prereleaseVersions)
        Cfg.Status = AutoUpdaterStatus.eStatusUpdatingService
        Cfg.StatusText = "Updating the service to " & info.LastVersion
        For Each fi As FileInfo In New DirectoryInfo(Path.Combine(packagesPath, My.Settings.ServicePackageName & "." & info.LastVersion, "lib", "net472")).GetFiles()
            Dim target As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, fi.Name)
            ' A file that the running process holds open can be renamed but not overwritten, so
            ' each current file is moved aside before the new one is copied in; a leftover .old is
            ' deleted first because File.Move fails when the destination exists.
            If File.Exists(target) Then
                If File.Exists(target & ".old") Then File.Delete(target & ".old")
                File.Move(target, target & ".old")
            End If
            ' CopyTo without overwrite is enough because the target was just moved away or never
            ' existed.
            fi.CopyTo(target)
        Next
        ' The arguments are set before State so the save in the State setter persists them. Their
        ' order must match the indexes Restart reads: UpdateNewVersion's eight strings then the
        ' prerelease flag as a(8), InstallApplication's nine strings then the flag as a(9).
        Cfg.RestartArguments = arguments
        Cfg.State = AutoUpdaterState.eStateServiceRestarted
        Log("WelveTia.updateService:" & info.LastVersion, EventLogEntryType.Information)
        ' Returning True after this makes the caller stop before touching IIS or databases; the
        ' work resumes from Restart on the next start.
        RaiseEvent StopService()
        Return True
    End Function

    ''' <summary>
    ''' Copies the package's site files (its content folder but content\sql) into a new folder.
    ''' </summary>
    Private Sub copySiteFiles(packagesPath As String, packageName As String, version As String, physicalPath As String)
        ' The content folder is the one downloadPackage extracted for this package name and
        ' version.
        Dim content As New DirectoryInfo(Path.Combine(packagesPath, packageName & "." & version, "content"))
        Dim target As DirectoryInfo = Directory.CreateDirectory(physicalPath)
        For Each fi As FileInfo In content.GetFiles()
            ' Top-level files overwrite what is already at physicalPath.
            fi.CopyTo(Path.Combine(target.FullName, fi.Name), True)
        Next
        ' Option Compare Text makes this comparison case-insensitive, so sql, SQL or Sql are all
        ' left out of the site.
        For Each sourceSubDir As DirectoryInfo In content.GetDirectories().Where(Function(d) d.Name <> "sql")
            CopyAll(sourceSubDir, target.CreateSubdirectory(sourceSubDir.Name))
        Next
    End Sub

    ''' <summary>
    ''' The application's connection strings: those that template's own file declares are copied
    ''' in, then each one named in databases gets that database as its catalog.
    ''' </summary>
    Private Sub setConnectionStrings(app As Microsoft.Web.Administration.Application, template As System.Configuration.Configuration, databases As Dictionary(Of String, String))
        ' The application must already be registered in IIS, since its Web.config is opened
        ' through it.
        Dim webconf As System.Configuration.Configuration = getConfigurationWebConfig(app)
        Dim section As ConnectionStringsSection = webconf.ConnectionStrings
        If template IsNot Nothing Then
            For Each cs As ConnectionStringSettings In template.ConnectionStrings.ConnectionStrings
                ' Option Compare Text makes the path comparison case-insensitive; strings
                ' inherited from machine-level or parent configuration have another Source and are
                ' skipped, so only those written in the template's own Web.config are carried
                ' over.
                If cs.ElementInformation.Source <> template.FilePath Then Continue For
                ' Remove then Add replaces an entry of the same name instead of failing on a
                ' duplicate.
                section.ConnectionStrings.Remove(cs.Name)
                section.ConnectionStrings.Add(New ConnectionStringSettings(cs.Name, cs.ConnectionString, cs.ProviderName))
            Next
        End If
        For Each cs As ConnectionStringSettings In section.ConnectionStrings
            ' The lookup uses the dictionary's comparer; the caller builds it with
            ' OrdinalIgnoreCase, so names match regardless of case.
            If databases.ContainsKey(cs.Name) Then
                Dim csb As New SqlClient.SqlConnectionStringBuilder(cs.ConnectionString)
                ' Only the catalog changes: with databases("ConfConnectionString") = "X", a string
                ' with server s and catalog Prod becomes one with server s and catalog X, other
                ' keys kept.
                csb.InitialCatalog = databases(cs.Name)
                cs.ConnectionString = csb.ConnectionString
            End If
        Next
        webconf.Save()
    End Sub

    Public Sub UpdateNewVersion(ByVal projectName As String, ByVal siteName As String, ByVal currentPhysicalPath As String, ByVal currentVirtualPath As String, ByVal packageName As String, ByVal packageRepoUrl As String, ByVal currentVersion As String, ByVal newVersion As String, ByVal forceUpdate As Boolean, Optional ByVal prereleaseVersions As Boolean = False) Implements IAutoUpdaterService.UpdateNewVersion
        Try
            Log(String.Format("WelveTia.UpdateNewVersion.Enter:projectName={0};siteName={1};currentPhysicalPath={2};currentVirtualPath={3};packageName={4};packageRepoUrl={5};currentVersion={6};newVersion={7};forceUpdate={8}", projectName, siteName, currentPhysicalPath, currentVirtualPath, packageName, packageRepoUrl, currentVersion, newVersion, forceUpdate), EventLogEntryType.Information)
            ' Only failures in starting the worker reach the catch below; anything the worker
            ' throws is recorded in Cfg instead.
            startOperation(AutoUpdateOperation.eOperationUpdateApplication, forceUpdate,
                           Sub() doUpdateNewVersion(projectName, siteName, currentPhysicalPath, currentVirtualPath, packageName, packageRepoUrl, currentVersion, newVersion, prereleaseVersions))
        Catch ex As Exception
            Log("WelveTia.UpdateNewVersion.ERROR:" & ex.ToString(), EventLogEntryType.Error)
            Throw New FaultException("AutoUpdaterService.UpdateNewVersion" + ":" + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Installs newVersion beside the current version: its package in the local feed, copies of the
    ''' configuration database and of each data model it updates, brought to the new schema, and an
    ''' IIS application at the side-by-side path in the current application's pool.
    ''' </summary>
    Private Sub doUpdateNewVersion(projectName As String, siteName As String, currentPhysicalPath As String, currentVirtualPath As String, packageName As String, packageRepoUrl As String, currentVersion As String, newVersion As String, prereleaseVersions As Boolean)
        ' The arguments are this method's own, in UpdateNewVersion's order, with the flag as text
        ' because RestartArguments holds strings.
        If updateService(packageRepoUrl, prereleaseVersions, projectName, siteName, currentPhysicalPath, currentVirtualPath, packageName, packageRepoUrl, currentVersion, newVersion, prereleaseVersions.ToString()) Then Return
        Dim normalizedProjectName As String = NormalizeString(projectName)
        Dim newVirtualPath As String = getOldVirtualPath(normalizedProjectName, newVersion)
        Dim newPhysicalPath As String = getOldPhysicalPath(New DirectoryInfo(currentPhysicalPath), normalizedProjectName, newVersion)

        Dim srvMgr As ServerManager = getServerManager(siteName)
        Dim currentApp As Microsoft.Web.Administration.Application = getSite(srvMgr, siteName).Applications(currentVirtualPath)
        If currentApp Is Nothing Then Throw New Exception("Application " & currentVirtualPath & " not found in " & siteName)
        ' An application already at the side-by-side path is either reported back for confirmation
        ' or, when the caller forced the update, removed through doDeleteVersion before the new
        ' install.
        If getSite(srvMgr, siteName).Applications(newVirtualPath) IsNot Nothing Then
            If Not Cfg.UpdateForceUpdate Then
                waitForResponse("Version " & newVersion & " is already installed at " & newVirtualPath & ". Call again with forceUpdate to replace it.")
                Return
            End If
            Cfg.StatusText = "Removing the installed version " & newVersion
            doDeleteVersion(projectName, siteName, currentPhysicalPath, currentVirtualPath, packageName, currentVersion, newVersion, False)
        End If

        Dim packagesPath As String = downloadPackage(packageName, packageRepoUrl, newVersion, prereleaseVersions)

        Cfg.Status = AutoUpdaterStatus.eStatusUpdateDatabase
        ' Progress milestones for this operation are 10 and 20 in downloadPackage, then 30, 40, 80
        ' and 100 in finishOperation.
        Cfg.Progress = 30
        Dim currentConfig As System.Configuration.Configuration = getConfigurationWebConfig(currentApp)
        Dim confConnectionString As String = currentConfig.ConnectionStrings.ConnectionStrings("ConfConnectionString").ConnectionString
        Dim confBuilder As New SqlClient.SqlConnectionStringBuilder(confConnectionString)
        Dim currentDbName As String = confBuilder.InitialCatalog
        ' The backup and restore work from master, with the current database name passed
        ' separately, since the copy is made under a new name.
        confBuilder.InitialCatalog = "master"
        doUpdateNewVersion_BackUpAndRestoreDatabase(confBuilder.ConnectionString, currentDbName, newVersion, normalizedProjectName)
        Dim newDatabases As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ' Every key added to newDatabases repoints that connection string of the new application
        ' to the copied database in setConnectionStrings.
        newDatabases("ConfConnectionString") = getNewDatabaseName(normalizedProjectName, newVersion, "")

        Cfg.Progress = 40
        loadDataModelsConfig(confConnectionString, siteName, currentVirtualPath)
        ' Models without UpdateDataModel are left alone. Models that are updated but not backed up
        ' get no entry in newDatabases, so the new application keeps their current catalog.
        For Each model As ObriviaDataModel In Cfg.DataModels.Where(Function(m) m.UpdateDataModel)
            If model.BackupDataModel Then
                doUpdateNewVersion_BackupAndRestoreDatamodel(model, newVersion, normalizedProjectName)
                newDatabases(model.Name) = getNewDatabaseName(normalizedProjectName, newVersion, model.DacPacName)
            End If
            doUpdateNewVersion_UpdateDatamodel(model, newVersion, packageName, packagesPath, normalizedProjectName)
        Next

        Cfg.Status = AutoUpdaterStatus.eStatusUpdateIIS
        Cfg.StatusText = "Installing version " & newVersion & " at " & newVirtualPath
        Cfg.Progress = 80
        ' Any earlier folder at the side-by-side path is cleared so files from a previous install
        ' of this version do not remain.
        deleteDirectoryAbsolute(newPhysicalPath)
        copySiteFiles(packagesPath, packageName, newVersion, newPhysicalPath)
        ' When the package ships no Web.config, the current application's one is copied, so the
        ' new application starts with the current settings and setConnectionStrings has a file to
        ' edit.
        If Not File.Exists(Path.Combine(newPhysicalPath, "Web.config")) Then
            File.Copy(Path.Combine(currentApp.VirtualDirectories.First().PhysicalPath, "Web.config"), Path.Combine(newPhysicalPath, "Web.config"))
        End If
        srvMgr = getServerManager(siteName)
        Dim newApp As Microsoft.Web.Administration.Application = getSite(srvMgr, siteName).Applications.Add(newVirtualPath, newPhysicalPath)
        newApp.ApplicationPoolName = currentApp.ApplicationPoolName
        ' The application is committed before setConnectionStrings, which reaches the new
        ' Web.config through it; the template is the current application's configuration, so its
        ' own connection strings are carried over before the catalogs change.
        srvMgr.CommitChanges()
        setConnectionStrings(newApp, currentConfig, newDatabases)

        finishOperation()
        Log("WelveTia.UpdateNewVersion.Exit:" & newVirtualPath, EventLogEntryType.Information)
    End Sub

    Public Sub InstallApplication(ByVal projectName As String, ByVal siteName As String, ByVal physicalPath As String, ByVal virtualPath As String, ByVal packageName As String, ByVal packageRepoUrl As String, ByVal version As String, ByVal databaseName As String, ByVal additionalData As String, ByVal forceInstall As Boolean, Optional ByVal prereleaseVersions As Boolean = False) Implements IAutoUpdaterService.InstallApplication
        Try
            Log(String.Format("WelveTia.InstallApplication.Enter:projectName={0};siteName={1};physicalPath={2};virtualPath={3};packageName={4};packageRepoUrl={5};version={6};databaseName={7};forceInstall={8}", projectName, siteName, physicalPath, virtualPath, packageName, packageRepoUrl, version, databaseName, forceInstall), EventLogEntryType.Information)
            ' forceInstall is stored as Cfg.UpdateForceUpdate, the same flag the update operation
            ' reads.
            startOperation(AutoUpdateOperation.eOperationInstallApplication, forceInstall,
                           Sub() doInstallApplication(projectName, siteName, physicalPath, virtualPath, packageName, packageRepoUrl, version, databaseName, additionalData, prereleaseVersions))
        Catch ex As Exception
            Log("WelveTia.InstallApplication.ERROR:" & ex.ToString(), EventLogEntryType.Error)
            Throw New FaultException("AutoUpdaterService.InstallApplication" + ":" + ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Installs version as the application at virtualPath: its files at physicalPath, the
    ''' configuration database databaseName deployed from content\sql\<packageName>.dacpac, and each
    ''' data model that additionalData gives a connection string for deployed from its own dacpac.
    ''' additionalData is a JSON array of {"ConnStringId": "connection string"} objects; an entry
    ''' ConfConnectionString, when given, names the configuration database's server instead of the
    ''' package's Web.config. An install that fails midway removes what it made.
    ''' </summary>
    Private Sub doInstallApplication(projectName As String, siteName As String, physicalPath As String, virtualPath As String, packageName As String, packageRepoUrl As String, version As String, databaseName As String, additionalData As String, prereleaseVersions As Boolean)
        ' Same resume scheme as doUpdateNewVersion, with ten strings so Restart can read the flag
        ' at a(9).
        If updateService(packageRepoUrl, prereleaseVersions, projectName, siteName, physicalPath, virtualPath, packageName, packageRepoUrl, version, databaseName, additionalData, prereleaseVersions.ToString()) Then Return
        Dim srvMgr As ServerManager = getServerManager(siteName)
        If getSite(srvMgr, siteName).Applications(virtualPath) IsNot Nothing Then
            If Not Cfg.UpdateForceUpdate Then
                waitForResponse("An application is already installed at " & virtualPath & ". Call again with forceInstall to replace it.")
                Return
            End If
            Cfg.StatusText = "Removing the application at " & virtualPath
            doDeleteVersion(projectName, siteName, physicalPath, virtualPath, packageName, version, version, True)
        End If

        Dim packagesPath As String = downloadPackage(packageName, packageRepoUrl, version, prereleaseVersions)
        ' Empty or missing additionalData counts as no connection strings, so only the package's
        ' Web.config can then supply ConfConnectionString.
        Dim jCnnstrings As Newtonsoft.Json.Linq.JArray = If(String.IsNullOrEmpty(additionalData), New Newtonsoft.Json.Linq.JArray(), Newtonsoft.Json.Linq.JArray.Parse(additionalData))
        ' Only databases that did not exist before this install are listed, so a failure drops
        ' what this run created and leaves existing databases in place.
        Dim createdDatabases As New List(Of ObriviaDataModel)
        Dim app As Microsoft.Web.Administration.Application = Nothing
        ' Everything from here on is undone by the catch if any step throws, then the exception is
        ' rethrown for startOperation to record.
        Try
            Cfg.Status = AutoUpdaterStatus.eStatusUpdateIIS
            Cfg.StatusText = "Installing version " & version & " at " & virtualPath
            Cfg.Progress = 30
            copySiteFiles(packagesPath, packageName, version, physicalPath)
            srvMgr = getServerManager(siteName)
            app = getSite(srvMgr, siteName).Applications.Add(virtualPath, physicalPath)
            srvMgr.CommitChanges()

            Cfg.Status = AutoUpdaterStatus.eStatusUpdateDatabase
            Cfg.Progress = 40
            ' Each array element is an object whose first property names the connection string;
            ' Option Compare Text makes the name match case-insensitive. For example
            ' [{"ConfConnectionString":"Server=db1;Integrated Security=true"}] selects that entry.
            Dim jConf As Newtonsoft.Json.Linq.JToken = jCnnstrings.FirstOrDefault(Function(t) CType(t.First, Newtonsoft.Json.Linq.JProperty).Name = "ConfConnectionString")
            Dim confSettings As ConnectionStringSettings = getConfigurationWebConfig(app).ConnectionStrings.ConnectionStrings("ConfConnectionString")
            If jConf Is Nothing AndAlso confSettings Is Nothing Then Throw New Exception("Neither additionalData nor the package's Web.config gives ConfConnectionString")
            ' jConf.First.First is the value of that first property; whichever source is used, the
            ' catalog is then replaced by databaseName.
            Dim confBuilder As New SqlClient.SqlConnectionStringBuilder(If(jConf Is Nothing, confSettings.ConnectionString, jConf.First.First.ToString()))
            confBuilder.InitialCatalog = databaseName
            Dim configuration As New ObriviaDataModel With {.Name = "ConfConnectionString", .ConnectionString = confBuilder.ConnectionString, .DacPacName = packageName, .BackupDataModel = False}
            Dim databases As New List(Of ObriviaDataModel) From {configuration}
            deployNewDatabase(configuration, version, packageName, packagesPath, createdDatabases)

            loadDataModelsConfig(configuration.ConnectionString, jCnnstrings)
            For Each model As ObriviaDataModel In Cfg.DataModels.Where(Function(m) m.ConnectionString IsNot Nothing)
                ' Each deployed model adds 5 to the progress: with three models it goes 45, 50, 55
                ' before jumping to 90.
                Cfg.Progress += 5
                ' A copy with BackupDataModel False is deployed so the loaded model in Cfg stays
                ' as it was read.
                Dim target As New ObriviaDataModel With {.Name = model.Name, .ConnectionString = model.ConnectionString, .DacPacName = model.DacPacName, .IncludeCompositeObjects = model.IncludeCompositeObjects, .BackupDataModel = False}
                deployNewDatabase(target, version, packageName, packagesPath, createdDatabases)
                databases.Add(target)
            Next

            Cfg.Status = AutoUpdaterStatus.eStatusUpdateIIS
            Cfg.Progress = 90
            Dim webconf As System.Configuration.Configuration = getConfigurationWebConfig(app)
            For Each model As ObriviaDataModel In databases
                webconf.ConnectionStrings.ConnectionStrings.Remove(model.Name)
                ' Each entry is written with the SqlClient provider, replacing any entry of the
                ' same name from the package.
                webconf.ConnectionStrings.ConnectionStrings.Add(New ConnectionStringSettings(model.Name, model.ConnectionString, "System.Data.SqlClient"))
            Next
            webconf.Save()
        Catch ex As Exception
            Cfg.StatusText = "Removing the failed installation"
            For Each model As ObriviaDataModel In createdDatabases
                ' Only databases recorded by deployNewDatabase are dropped.
                doDeleteDatabase(model.MasterConnectionString, model.dbName)
            Next
            If app IsNot Nothing Then
                srvMgr = getServerManager(siteName)
                getSite(srvMgr, siteName).Applications.Remove(getSite(srvMgr, siteName).Applications(virtualPath))
                srvMgr.CommitChanges()
            End If
            ' The folder is removed even when the failure came before the IIS application was
            ' created, since copySiteFiles may already have filled it.
            deleteDirectoryAbsolute(physicalPath)
            Throw
        End Try

        finishOperation()
        Log("WelveTia.InstallApplication.Exit:" & virtualPath, EventLogEntryType.Information)
    End Sub

    ''' <summary>
    ''' Deploys the model's dacpac into its database, and adds the database to created when the
    ''' deployment created it.
    ''' </summary>
    Private Sub deployNewDatabase(model As ObriviaDataModel, version As String, packageName As String, packagesPath As String, created As List(Of ObriviaDataModel))
        Using conn As New SqlClient.SqlConnection(model.MasterConnectionString)
            Dim server As New Microsoft.SqlServer.Management.Smo.Server(New Microsoft.SqlServer.Management.Common.ServerConnection(conn))
            ' The existence check comes before the deployment, so a database the deployment
            ' creates is listed in created and a database that already existed is not.
            If Not server.Databases.Contains(model.dbName) Then created.Add(model)
        End Using
        ' An empty project name is passed because an install deploys into the model's own database
        ' rather than a versioned copy.
        doUpdateNewVersion_UpdateDatamodel(model, version, packageName, packagesPath, "")
    End Sub

    Public Sub setCurrentVersion(ByVal projectName As String, ByVal siteName As String, ByVal currentPhysicalPath As String, ByVal currentVirtualPath As String, ByVal packageName As String, ByVal packageRepoUrl As String, ByVal currentVersion As String, ByVal newVersion As String, ByVal forceUpdate As Boolean) Implements IAutoUpdaterService.setCurrentVersion
        Try
            Log(String.Format("WelveTia.setCurrentVersion.Enter:projectName={0};siteName={1};currentPhysicalPath={2};currentVirtualPath={3};packageName={4};currentVersion={5};newVersion={6};forceUpdate={7}", projectName, siteName, currentPhysicalPath, currentVirtualPath, packageName, currentVersion, newVersion, forceUpdate), EventLogEntryType.Information)
            ' This operation records eOperationUpdateApplication and never calls updateService, so
            ' it does not stop the service to update it.
            startOperation(AutoUpdateOperation.eOperationUpdateApplication, forceUpdate,
                           Sub()
                               Cfg.Status = AutoUpdaterStatus.eStatusUpdateIIS
                               Dim srvMgr As ServerManager = getServerManager(siteName)
                               Dim site As Site = getSite(srvMgr, siteName)
                               Dim newVirtualPath As String = getOldVirtualPath(NormalizeString(projectName), newVersion)
                               Dim newApp As Microsoft.Web.Administration.Application = site.Applications(newVirtualPath)
                               ' A missing side-by-side application throws inside the worker and
                               ' ends as eStateFinishedError.
                               If newApp Is Nothing Then Throw New Exception("Version " & newVersion & " is not installed at " & newVirtualPath)
                               Dim confConnectionString As String = getConfigurationWebConfig(site.Applications(currentVirtualPath)).ConnectionStrings.ConnectionStrings("ConfConnectionString").ConnectionString
                               Dim csb As New SqlClient.SqlConnectionStringBuilder(confConnectionString)
                               Dim currentDBName As String = csb.InitialCatalog
                               ' The current database name is kept before the builder is pointed
                               ' at master; doSetCurrentVersion gets both the name and the master
                               ' connection string.
                               csb.InitialCatalog = "master"
                               loadDataModelsConfig(confConnectionString, siteName, currentVirtualPath)
                               doSetCurrentVersion(projectName, siteName, packageName, currentVersion, currentVirtualPath, currentPhysicalPath, newVersion, newVirtualPath, newApp.VirtualDirectories.First().PhysicalPath, currentDBName, csb.ConnectionString)
                           End Sub)
        Catch ex As Exception
            Log("WelveTia.setCurrentVersion.ERROR:" & ex.ToString(), EventLogEntryType.Error)
            Throw New FaultException("AutoUpdaterService.setCurrentVersion" + ":" + ex.Message)
        End Try
    End Sub

End Class
