' Keeps SQL Server data models in step with a new package version, and builds only for the net472
' target. The loadDataModelsConfig overloads fill Cfg.DataModels from the DbConnectionStrings
' table in a configuration database. They pair its rows with connection strings taken either from
' the IIS application's web.config or from a JSON array. The backup-and-restore methods use SMO to
' take a full backup of a database and restore it under the name getNewDatabaseName returns.
' doUpdateNewVersion_UpdateDatamodel then deploys the package's dacpac with DacServices, either
' into that copy or into the live database. Progress goes out through Cfg.StatusText and
' Cfg.UpdateBackupProgress, and every error is logged and then rethrown. Option Compare Text makes
' the VB string comparisons below case-insensitive.
Option Compare Text
#If TargetFramework = "net472" Then
Imports System.ServiceModel
Imports System.IO
Imports System.Data.SqlClient
Imports System.Management
Imports System.ServiceProcess
Imports System.Configuration.Install
Imports NuGet
Imports NuGet.Protocol
Imports NuGet.Configuration
Imports NuGet.Common
Imports NuGet.Packaging
Imports System.Xml
Imports Microsoft.Web.Administration
Imports System.Configuration
Imports System.Web
Imports System.Net.Http
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Microsoft.SqlServer.Dac
Imports Microsoft.SqlServer.Management.Common
Imports Microsoft.SqlServer.Management.Smo
Imports Oracle.ManagedDataAccess.Client
Imports System.Linq


Partial Public Class AutoUpdaterService
    Implements IAutoUpdaterService

    ''' <summary>
    ''' Copies model.dbName to a new database named getNewDatabaseName(internalProjectName,
    ''' newVersion, model.DacPacName), which is the name doUpdateNewVersion_UpdateDatamodel targets
    ''' when BackupDataModel is set. No handler is attached to the backup here, so
    ''' UpdateBackupProgress stays at 0 until the restore starts reporting from 50.
    ''' </summary>
    Private Sub doUpdateNewVersion_BackupAndRestoreDatamodel(ByRef model As ObriviaDataModel, newVersion As String, internalProjectName As String)
        Try
            Dim StartTime = DateTime.Now
            Log("WelveTia.doUpdateNewVersion_BackupAndRestoreDatamodel.Enter", EventLogEntryType.Information)

            ' Connects through the master connection string so that SMO can back up, drop and
            ' restore databases at the server level.
            Using SourceConnection As New SqlConnection(model.MasterConnectionString)
                ' Get Default File path.
                ' Reference the server.
                Dim SourceServer As New Server(New ServerConnection(SourceConnection))
                ' Get the default files for backup.
                Dim defaultDataFileName As String = SourceServer.Databases(model.dbName).FileGroups(0).Files(0).Name
                Dim defaultLogFileName As String = SourceServer.Databases(model.dbName).LogFiles(0).Name


                ' Resets the status shown for the backup phase.
                Cfg.StatusText = "Backing Up Database"
                Cfg.UpdateBackupProgress = 0

                'BACKUP
                Dim backup As New Backup
                backup.Action = BackupActionType.Database
                backup.BackupSetDescription = model.dbName
                backup.BackupSetName = model.dbName
                backup.Database = model.dbName
                ' The name is the database name plus a 14-digit timestamp and carries no folder.
                ' The cleanup at the end therefore looks for the file under the server's
                ' BackupDirectory.
                Dim backupFileName As String = model.dbName & "_" & System.DateTime.Now.ToString("yyyyMMddhhmmss") & ".bak"
                Dim bdi As New BackupDeviceItem(backupFileName, DeviceType.File)
                backup.Devices.Add(bdi)
                backup.Incremental = False
                backup.LogTruncation = BackupTruncateLogType.TruncateOnly
                backup.Script(SourceServer)
                backup.SqlBackup(SourceServer)
                ' The same device item, pointing at the same .bak file, is reused as the restore
                ' source below.
                backup.Devices.Remove(bdi)


                'RESTORE
                Dim restore As Restore = Nothing
                ' The target name depends on the project, the version and the dacpac name, so
                ' running the same update again produces the same name.
                Dim restoreDbName As String = getNewDatabaseName(internalProjectName, newVersion, model.DacPacName)
                SourceServer.Databases.Refresh()
                ' A database that already has the target name is killed first, which closes its
                ' connections and drops it. A repeated run therefore replaces the earlier copy
                ' rather than failing.
                If SourceServer.Databases.Contains(restoreDbName) Then
                    SourceServer.KillDatabase(restoreDbName)
                End If

                restore = New Restore
                ' Restore progress is mapped into the 50–100 range of UpdateBackupProgress.
                AddHandler restore.PercentComplete, AddressOf doUpdateNewVersion_BackUpAndRestoreDatabase_RestorePercentComplete

                restore.Devices.Add(bdi)
                restore.Database = restoreDbName

                ' Need to relocate the data and log files to the new database names.
                Dim relocateData As New RelocateFile
                Dim relocateLog As New RelocateFile
                relocateData.LogicalFileName = defaultDataFileName
                ' Without relocation, the restore would try to reuse the source database's
                ' physical files, which are still in use. Each file gets a new name under the
                ' server's DefaultFile folder, built from the project name and a timestamp.
                relocateData.PhysicalFileName = SourceServer.DefaultFile & internalProjectName & "_" & System.DateTime.Now.ToString("yyyyMMddhhmmss") & "_Data.mdf"
                relocateLog.LogicalFileName = defaultLogFileName
                relocateLog.PhysicalFileName = SourceServer.DefaultFile & internalProjectName & "_" & System.DateTime.Now.ToString("yyyyMMddhhmmss") & "_Log.ldf"
                restore.RelocateFiles.Add(relocateData)
                restore.RelocateFiles.Add(relocateLog)

                ' NoRecovery = False brings the restored database online at once, and
                ' ReplaceDatabase lets the restore overwrite an existing database.
                restore.NoRecovery = False
                restore.ReplaceDatabase = True

                restore.SqlRestore(SourceServer)
                ' Refreshes the collection so that the new database can be found by name on the
                ' next line.
                SourceServer.Databases.Refresh()

                ' Renames the logical files to match the copy. For example, a copy named X gets
                ' data file X and log file X_log, so they no longer carry the source's logical
                ' names.
                SourceServer.Databases(restoreDbName).FileGroups(0).Files(0).Rename(restoreDbName)
                SourceServer.Databases(restoreDbName).LogFiles(0).Rename(restoreDbName & "_log")
                ' Deleting the backup file is best effort: a failure is swallowed, and the file is
                ' only removed if the service can see it on its own file system.
                Try
                    If File.Exists(SourceServer.BackupDirectory & "\" & backupFileName) Then
                        File.Delete(SourceServer.BackupDirectory & "\" & backupFileName)
                    End If
                Catch ex As Exception
                End Try

            End Using

            Dim StopTime = DateTime.Now
            Log("WelveTia.doUpdateNewVersion_BackupAndRestoreDatamodel.Exit.(" & (StopTime - StartTime).ToString & ")", EventLogEntryType.Information)
        Catch ex As Exception
            ' Only the message is logged, and the rethrow makes the caller stop the update.
            Log(String.Format("WelveTia.doUpdateNewVersion_BackupAndRestoreDatamodel.ERROR:{0}", ex.Message), EventLogEntryType.Error)
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' Applies the version's dacpac. The target is the restored copy when BackupDataModel is true
    ''' and model.dbName otherwise. In the first case, the copy must already exist under the same
    ''' version and DacPacName.
    ''' </summary>
    Private Sub doUpdateNewVersion_UpdateDatamodel(ByRef model As ObriviaDataModel, newVersion As String, PackageName As String, updatePath As String, internalProjectName As String)

        Dim service As DacServices = Nothing

        Try
            Dim restoreDbName As String = If(model.BackupDataModel, getNewDatabaseName(internalProjectName, newVersion, model.DacPacName), model.dbName)

            Dim StartTime = DateTime.Now
            Log("WelveTia.doUpdateNewVersion_UpdateDatamodel.Enter", EventLogEntryType.Information)

            'Dacpac Location
            Dim dacPacPath As String = updatePath & "\" & PackageName & "." & newVersion & "\content\sql\" & model.DacPacName & ".dacpac"
            Log("Updating with dacpac: " & dacPacPath, EventLogEntryType.Information)
            ' Memory storage loads the whole schema model into memory.
            Dim package As DacPackage = DacPackage.Load(dacPacPath, DacSchemaModelStorageType.Memory)

            'Update Dacpac
            service = New DacServices(model.ConnectionString)
            AddHandler service.ProgressChanged, AddressOf DacService_ProgressChanged
            AddHandler service.Message, AddressOf DacService_Message
            Dim options As New DacDeployOptions
            ' The existing database is updated in place rather than created again.
            options.CreateNewDatabase = False
            options.VerifyDeployment = False
            options.DropDmlTriggersNotInSource = False
            ' If a change could lose data, the deployment fails instead. That sends control to the
            ' catch below, which saves the script.
            options.BlockOnPossibleDataLoss = True
            options.IncludeCompositeObjects = model.IncludeCompositeObjects
            ' Smart defaults let new NOT NULL columns be added to tables that already hold rows.
            options.GenerateSmartDefaults = True

            ' These two file paths are only passed to the deployment contributor. The master
            ' connection is opened just long enough to read the server's DefaultFile folder.
            Dim defaultDataFilePath As String = Nothing
            Dim defaultLogFilePath As String = Nothing
            Using SourceConnection As New SqlClient.SqlConnection(model.MasterConnectionString)
                Dim SourceServer As New Microsoft.SqlServer.Management.Smo.Server(New ServerConnection(SourceConnection))
                defaultDataFilePath = SourceServer.DefaultFile & internalProjectName & "_" & System.DateTime.Now.ToString("yyyyMMddhhmmss") & ".mdf"
                defaultLogFilePath = SourceServer.DefaultFile & internalProjectName & "_" & System.DateTime.Now.ToString("yyyyMMddhhmmss") & ".ldf"
            End Using
            ' The contributor is chosen by its id, and its arguments are key=value pairs separated
            ' by semicolons.
            options.AdditionalDeploymentContributors = "ObriviaDeploymentContributor.DbCreateDatabaseModifier"
            options.AdditionalDeploymentContributorArguments = "DbCreateDatabaseModifier.MdfFilePath=" & defaultDataFilePath & ";DbCreateDatabaseModifier.LdfFilePath=" & defaultLogFilePath

            ' The script is generated before Deploy so that it can still be written to disk if the
            ' deployment fails.
            Dim script As String = service.GenerateDeployScript(package, restoreDbName, options)

            Try
                ' The True argument allows an existing database to be upgraded.
                service.Deploy(package, restoreDbName, True, options)
            Catch ex As Exception
                'SaveResults
                Try
                    ' The failed script is written to logs\<timestamp>_<database>.sql under the
                    ' service's base directory, and the folder is created if needed.
                    Dim logsPath As String = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "logs")
                    If Not System.IO.Directory.Exists(logsPath) Then
                        System.IO.Directory.CreateDirectory(logsPath)
                    End If
                    Dim filename As String = System.DateTime.Now.ToString("yyyyMMddhhmmss") & "_" & restoreDbName & ".sql"
                    System.IO.File.WriteAllText(logsPath & "\" & filename, script)
                Catch exSaveResults As Exception
                    ' A failure to save the script is only logged, so the deployment error thrown
                    ' next is not replaced.
                    Log(String.Format("WelveTia.doUpdateNewVersion_UpdateDatamodel.SaveScriptToDisk.ERROR:{0}", exSaveResults.ToString), EventLogEntryType.Error)
                End Try
                Throw ex
            End Try

            Dim StopTime = DateTime.Now
            Log("WelveTia.doUpdateNewVersion_UpdateDatamodel.Exit.(" & (StopTime - StartTime).ToString & ")", EventLogEntryType.Information)
        Catch ex As Exception
            ' An AggregateException is unwrapped one level so that both the log and the caller get
            ' the inner error.
            If (TypeOf ex Is System.AggregateException) Then
                If ((ex.InnerException IsNot Nothing)) Then
                    ex = ex.InnerException
                End If
            End If
            Log(String.Format("WelveTia.doUpdateNewVersion_UpdateDatamodel.ERROR:{0}", ex.Message), EventLogEntryType.Error)
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds Cfg.DataModels from the active configuration rows and takes each connection string
    ''' from the IIS application's web.config. Every active row adds a model. When web.config has no
    ''' matching entry, the model is added without a connection string and without the optional
    ''' settings.
    ''' </summary>
    Private Sub loadDataModelsConfig(confConnectionString As String, siteName As String, currentvirtualpath As String)

        Cfg.DataModels = New List(Of ObriviaDataModel)
        Dim dtCnnStrings As New DataTable
        Dim cmdCnnStrings As SqlCommand
        Using confConn As New SqlConnection(confConnectionString)
            confConn.Open()
            ' The row describing the configuration connection itself is left out.
            cmdCnnStrings = New SqlCommand("select * from DbConnectionStrings where ConnStringId<>'ConfConnectionString'", confConn)
            Using connStringsAdapter As New SqlDataAdapter(cmdCnnStrings)
                connStringsAdapter.Fill(dtCnnStrings)
            End Using
            confConn.Close()
        End Using

        Using iisServerManager As ServerManager = getServerManager(siteName)
            Dim iisSite = getSite(iisServerManager, siteName)
            Dim iisApp = iisSite.Applications(currentvirtualpath)

            'Get ConnectionStrings
            If dtCnnStrings IsNot Nothing Then
                For Each row As DataRow In dtCnnStrings.Rows
                    ' If the table has no Active column, no model is added. The row value is
                    ' converted to Boolean.
                    If (dtCnnStrings.Columns.Contains("Active") AndAlso row("Active")) Then

                        Dim dataModel As New ObriviaDataModel
                        dataModel.Name = row("ConnStringId").ToString
                        'ConnectionString

                        Dim cnnsettings As ConnectionStringSettings = Nothing
                        ' The web.config is read again for every active row.
                        Dim cnnstringSectionWebConfig = getConfigurationWebConfig(iisApp).ConnectionStrings
                        For Each cnnsetting As System.Configuration.ConnectionStringSettings In cnnstringSectionWebConfig.ConnectionStrings
                            ' Names are compared case-insensitively. If names repeat, the last
                            ' matching entry wins.
                            If (cnnsetting.Name.ToLower = dataModel.Name.ToLower) Then
                                cnnsettings = cnnsetting
                            End If
                        Next
                        If (Not IsNothing(cnnsettings)) Then
                            Dim csb As New SqlConnectionStringBuilder(cnnsettings.ConnectionString)
                            ' The stored string is rebuilt with TrustServerCertificate turned on,
                            ' so it differs from the web.config value in that key.
                            csb.TrustServerCertificate = True
                            dataModel.ConnectionString = csb.ConnectionString

                            ' Each optional column is copied only if the table has it. Otherwise
                            ' the model keeps its default for that setting.
                            If (dtCnnStrings.Columns.Contains("UpdateDataModel")) Then dataModel.UpdateDataModel = row("UpdateDataModel")
                            If (dtCnnStrings.Columns.Contains("DacPacName")) Then dataModel.DacPacName = row("DacPacName").ToString
                            If (dtCnnStrings.Columns.Contains("BackupDataModel")) Then dataModel.BackupDataModel = row("BackupDataModel")
                            If (dtCnnStrings.Columns.Contains("IncludeCompositeObjects")) Then dataModel.IncludeCompositeObjects = row("IncludeCompositeObjects")
                        End If
                        ' The model is added even when no connection string was found.
                        Cfg.DataModels.Add(dataModel)
                    End If
                Next
            End If
        End Using
    End Sub
    ''' <summary>
    ''' Same as the IIS overload, except that connection strings come from a JSON array. Each
    ''' element is an object whose first property name is the connection id, for example {"Main":
    ''' "Server=..."}. This overload leaves TrustServerCertificate as written.
    ''' </summary>
    Private Sub loadDataModelsConfig(confConnectionString As String, jCnnstrings As Newtonsoft.Json.Linq.JArray)

        Cfg.DataModels = New List(Of ObriviaDataModel)
        Dim dtCnnStrings As New DataTable
        Dim cmdCnnStrings As SqlCommand
        Using confConn As New SqlConnection(confConnectionString)
            confConn.Open()
            cmdCnnStrings = New SqlCommand("select * from DbConnectionStrings where ConnStringId<>'ConfConnectionString'", confConn)
            Using connStringsAdapter As New SqlDataAdapter(cmdCnnStrings)
                connStringsAdapter.Fill(dtCnnStrings)
            End Using
            confConn.Close()
        End Using

        'Get ConnectionStrings
        If dtCnnStrings IsNot Nothing Then
            For Each row As DataRow In dtCnnStrings.Rows
                If (dtCnnStrings.Columns.Contains("Active") AndAlso row("Active")) Then

                    Dim dataModel As New ObriviaDataModel
                    dataModel.Name = row("ConnStringId").ToString
                    'ConnectionString
                    Dim result As IEnumerable(Of JToken) = jCnnstrings.Where(Function(t) CType(t.First, JProperty).Name = row("ConnStringId").ToString)
                    If result.Count > 0 Then
                        ' Uses only the first match. result(0).First.First is the value of that
                        ' property, read as a string.
                        dataModel.ConnectionString = CType(result(0).First.First, Newtonsoft.Json.Linq.JValue).Value.ToString
                        If (dtCnnStrings.Columns.Contains("UpdateDataModel")) Then dataModel.UpdateDataModel = row("UpdateDataModel")
                        If (dtCnnStrings.Columns.Contains("BackupDataModel")) Then dataModel.BackupDataModel = row("BackupDataModel")
                        If (dtCnnStrings.Columns.Contains("DacPacName")) Then dataModel.DacPacName = row("DacPacName").ToString
                        If (dtCnnStrings.Columns.Contains("IncludeCompositeObjects")) Then dataModel.IncludeCompositeObjects = row("IncludeCompositeObjects")
                    End If
                    ' As in the other overload, a model is added even when no entry matched.
                    Cfg.DataModels.Add(dataModel)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Backs up currentDbName and restores it as getNewDatabaseName(internalProjectName,
    ''' packVersion, ""), with an empty dacpac name. Progress runs from 0 to 50 during the backup
    ''' and from 50 to 100 during the restore. The handlers are detached in Finally.
    ''' </summary>
    Private Sub doUpdateNewVersion_BackUpAndRestoreDatabase(masterConnectionString As String, currentDbName As String, packVersion As String, internalProjectName As String)

        Dim backup As Backup = Nothing
        Dim restore As Restore = Nothing
        Try
            Dim StartTime = DateTime.Now
            Log("WelveTia.doUpdateNewVersion_BackUpAndRestoreDatabase.Enter", EventLogEntryType.Information)

            Dim restoreDbName As String = getNewDatabaseName(internalProjectName, packVersion, "")
            Using SourceConnection As New SqlConnection(masterConnectionString)
                'Get Default File path.
                'Reference the server.
                Dim SourceServer As New Server(New ServerConnection(SourceConnection))
                'Get the default files for backup.
                Dim defaultDataFileName As String = SourceServer.Databases(currentDbName).FileGroups(0).Files(0).Name
                Dim defaultLogFileName As String = SourceServer.Databases(currentDbName).LogFiles(0).Name

                Cfg.StatusText = "Backing Up Database"
                Cfg.UpdateBackupProgress = 0

                backup = New Backup
                backup.Action = BackupActionType.Database
                backup.BackupSetDescription = currentDbName
                backup.BackupSetName = currentDbName
                backup.Database = currentDbName
                ' Backup progress is mapped to 0–50.
                AddHandler backup.PercentComplete, AddressOf doUpdateNewVersion_BackUpAndRestoreDatabase_BackupPercentComplete
                Dim backupFileName As String = currentDbName & "_" & System.DateTime.Now.ToString("yyyyMMddhhmmss") & ".bak"
                Dim bdi As New BackupDeviceItem(backupFileName, DeviceType.File)
                backup.Devices.Add(bdi)
                backup.Incremental = False
                backup.LogTruncation = BackupTruncateLogType.TruncateOnly
                backup.Script(SourceServer)
                backup.SqlBackup(SourceServer)
                backup.Devices.Remove(bdi)

                Cfg.StatusText = "Restoring Database"
                ' Set to 50 explicitly, in case the last backup event reported less than 100.
                Cfg.UpdateBackupProgress = 50

                SourceServer.Databases.Refresh()
                ' Any database with the target name is dropped before the restore, as in
                ' doUpdateNewVersion_BackupAndRestoreDatamodel.
                If SourceServer.Databases.Contains(restoreDbName) Then
                    SourceServer.KillDatabase(restoreDbName)
                End If

                restore = New Restore
                AddHandler restore.PercentComplete, AddressOf doUpdateNewVersion_BackUpAndRestoreDatabase_RestorePercentComplete

                restore.Devices.Add(bdi)
                restore.Database = restoreDbName

                ' Need to relocate the data and log files to the new database names.
                Dim relocateData As New RelocateFile
                Dim relocateLog As New RelocateFile
                relocateData.LogicalFileName = defaultDataFileName
                ' The new physical file names keep the copy's files apart from the files the
                ' source database still holds.
                relocateData.PhysicalFileName = SourceServer.DefaultFile & internalProjectName & "_" & System.DateTime.Now.ToString("yyyyMMddhhmmss") & "_Data.mdf"
                relocateLog.LogicalFileName = defaultLogFileName
                relocateLog.PhysicalFileName = SourceServer.DefaultFile & internalProjectName & "_" & System.DateTime.Now.ToString("yyyyMMddhhmmss") & "_Log.ldf"
                restore.RelocateFiles.Add(relocateData)
                restore.RelocateFiles.Add(relocateLog)

                restore.NoRecovery = False
                restore.ReplaceDatabase = True

                restore.SqlRestore(SourceServer)
                SourceServer.Databases.Refresh()

                ' Logical file names are matched to the new database name once the refreshed
                ' collection contains it.
                SourceServer.Databases(restoreDbName).FileGroups(0).Files(0).Rename(restoreDbName)
                SourceServer.Databases(restoreDbName).LogFiles(0).Rename(restoreDbName & "_log")
                Try
                    If File.Exists(SourceServer.BackupDirectory & "\" & backupFileName) Then
                        File.Delete(SourceServer.BackupDirectory & "\" & backupFileName)
                    End If
                Catch ex As Exception
                End Try

                ' Set to 100 only after the restore, the renames and the cleanup attempt have
                ' finished.
                Cfg.UpdateBackupProgress = 100

            End Using

            Dim StopTime = DateTime.Now
            Log("WelveTia.doUpdateNewVersion_BackUpAndRestoreDatabase.Exit.(" & (StopTime - StartTime).ToString & ")", EventLogEntryType.Information)
        Catch ex As Exception
            Log(String.Format("WelveTia.doUpdateNewVersion_BackUpAndRestoreDatabase.ERROR:{0}", ex.Message), EventLogEntryType.Error)
            Throw ex
        Finally
            ' The handlers are detached on success and on failure, each only if its object was
            ' created, so these SMO objects keep no reference to this service instance.
            If (backup IsNot Nothing) Then RemoveHandler backup.PercentComplete, AddressOf doUpdateNewVersion_BackUpAndRestoreDatabase_BackupPercentComplete
            If (restore IsNot Nothing) Then RemoveHandler restore.PercentComplete, AddressOf doUpdateNewVersion_BackUpAndRestoreDatabase_RestorePercentComplete
        End Try
    End Sub
    ''' <summary>
    ''' Maps backup percent onto 0–50. VB's CInt rounds halves to even, so 37% gives CInt(18.5) =
    ''' 18. Errors are only logged so that a progress problem never stops the backup.
    ''' </summary>
    Private Sub doUpdateNewVersion_BackUpAndRestoreDatabase_BackupPercentComplete(sender As Object, e As PercentCompleteEventArgs)
        Try
            Cfg.UpdateBackupProgress = CInt(e.Percent / 2)
        Catch ex As Exception
            Log(String.Format("WelveTia.doUpdateNewVersion_BackUpAndRestoreDatabase_PercentComplete.ERROR:{0}", ex.Message), EventLogEntryType.Error)
        End Try
    End Sub
    ''' <summary>
    ''' Maps restore percent onto 50–100, so 37% gives 50 + 18 = 68 and 100% gives 100. Errors are
    ''' logged and not rethrown.
    ''' </summary>
    Private Sub doUpdateNewVersion_BackUpAndRestoreDatabase_RestorePercentComplete(sender As Object, e As PercentCompleteEventArgs)
        Try
            Cfg.UpdateBackupProgress = 50 + CInt(e.Percent / 2)
        Catch ex As Exception
            Log(String.Format("WelveTia.doUpdateNewVersion_BackUpAndRestoreDatabase_PercentComplete.ERROR:{0}", ex.Message), EventLogEntryType.Error)
        End Try
    End Sub

End Class
#End If
