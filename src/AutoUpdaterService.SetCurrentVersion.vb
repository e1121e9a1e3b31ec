' Switches an IIS-hosted application from its running version to a newly installed one, and rolls
' the switch back when a step fails. doSetCurrentVersion drives the sequence: it renames the
' current SQL Server database aside and the new one into its place, moves the current site files
' to a side-by-side folder, moves the new files into the current folder, rewrites both application
' configs and restarts the pool. Progress and outcome go to the shared Cfg object. Each completed
' stage is recorded in a step variable, and the Catch block reads it to choose which undo calls to
' run, newest first. The rename and file-move helpers log on entry, exit and error, then rethrow
' so the driver sees every failure.
Option Compare Text
Option Strict Off
Imports System.IO
Imports System.ServiceModel
Imports Microsoft.Web.Administration
Imports System.Security.AccessControl
Imports System.ServiceModel.Discovery
Imports System.Management
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Threading
Imports System.Web
Partial Public Class AutoUpdaterService
    Implements IAutoUpdaterService

    ''' <summary>
    ''' Gives the running database the name of the retired version, so its own name is free for the
    ''' new database. It runs as one batch through a connection built from the given master
    ''' connection string.
    ''' </summary>
    Private Sub doSetCurrentVersion_doRenameCurrentDatabase(ByVal masterConnectionString As String, ByVal currentDBName As String, oldDBName As String)
        ' Declared outside the Try so the Catch can log the exact SQL that failed, or an empty
        ' string if the failure came before it was built.
        Dim cmdText As String = ""
        Try
            Log(String.Format("AutoUpdaterService.doSetCurrentVersion_doRenameCurrentDatabase.Enter.currentDBName={0};oldDBName={1}", currentDBName, oldDBName), EventLogEntryType.Information)
            Cfg.StatusText = "Renaming old database"

            Using conn As New SqlConnection(masterConnectionString)
                ' SINGLE_USER WITH ROLLBACK IMMEDIATE disconnects other sessions and rolls back
                ' their open transactions, so the rename can take exclusive access. MULTI_USER is
                ' then set under the new name, because the old name no longer exists. Each "]" is
                ' doubled for bracket quoting: a name a]b becomes [a]]b].
                cmdText = "ALTER DATABASE  [" & Replace(currentDBName, "]", "]]") & "] SET SINGLE_USER WITH ROLLBACK IMMEDIATE;ALTER DATABASE [" & Replace(currentDBName, "]", "]]") & "] MODIFY NAME = [" & Replace(oldDBName, "]", "]]") & "];ALTER DATABASE  [" & Replace(oldDBName, "]", "]]") & "] SET MULTI_USER WITH ROLLBACK IMMEDIATE;"
                Dim cmd As New SqlCommand(cmdText, conn)
                conn.Open()
                cmd.ExecuteNonQuery()
            End Using

            Log(String.Format("AutoUpdaterService.doSetCurrentVersion_doRenameCurrentDatabase.Exit.currentDBName={0};oldDBName={1}", currentDBName, oldDBName), EventLogEntryType.Information)
        Catch ex As Exception
            Log(String.Format("AutoUpdaterService.doSetCurrentVersion_doRenameCurrentDatabase.ERROR.SmoCmd={0}.Exception={1}", cmdText, ex.ToString()), EventLogEntryType.Error)
            Throw ex
        End Try
    End Sub
    ''' <summary>
    ''' The mirror of the rename above: it moves the new database onto the name the running version
    ''' used, so the current connection strings reach it. The caller runs it only after the current
    ''' database has left that name, because two databases cannot share one name.
    ''' </summary>
    Private Sub doSetCurrentVersion_doRenameNewDatabase(ByVal masterConnectionString As String, ByVal newDBName As String, currentDBName As String)
        Dim cmdText As String = ""
        Try
            Log(String.Format("AutoUpdaterService.doSetCurrentVersion_doRenameNewDatabase.Enter.newDBName={0},currentDBName={1}", newDBName, currentDBName), EventLogEntryType.Information)
            Using conn As New SqlConnection(masterConnectionString)
                ' Same three statements as the current-database rename, with the source and target
                ' swapped: single-user on newDBName, rename to currentDBName, then multi-user
                ' under currentDBName.
                cmdText = "ALTER DATABASE  [" & Replace(newDBName, "]", "]]") & "] SET SINGLE_USER WITH ROLLBACK IMMEDIATE;ALTER DATABASE [" & Replace(newDBName, "]", "]]") & "] MODIFY NAME = [" & Replace(currentDBName, "]", "]]") & "];ALTER DATABASE  [" & Replace(currentDBName, "]", "]]") & "] SET MULTI_USER WITH ROLLBACK IMMEDIATE;"
                Dim cmd As New SqlCommand(cmdText, conn)
                conn.Open()
                cmd.ExecuteNonQuery()
            End Using
            Log(String.Format("AutoUpdaterService.doSetCurrentVersion_doRenameNewDatabase.Exit.newDBName={0},currentDBName={1}", newDBName, currentDBName), EventLogEntryType.Information)
        Catch ex As Exception
            Log(String.Format("AutoUpdaterService.doSetCurrentVersion_doRenameNewDatabase.ERROR.SmoCmd={0},Exception={1}", cmdText, ex.ToString()), EventLogEntryType.Error)
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Moves the running version's folder to the side-by-side folder while its pool is stopped. The
    ''' Finally always tries to start the pool again, whether the move worked or not.
    ''' </summary>
    Private Sub doSetCurrentVersion_doCopyCurrentFiles(ByVal srvmgr As ServerManager, ByVal siteName As String, ByVal appPoolName As String, ByVal currentPhysicalPath As String, ByVal newCurrentPhysicalPath As String)
        Try
            Log(String.Format("AutoUpdaterService.doSetCurrentVersion_doCopyCurrentFiles.Enter.siteName={0};appPoolName={1};currentPhysicalPath={2};newCurrentPhysicalPath={3}", siteName, appPoolName, currentPhysicalPath, newCurrentPhysicalPath), EventLogEntryType.Information)
            Try
                ' The pool is stopped and the change committed before the move, so the worker
                ' process releases its files.
                srvmgr.ApplicationPools(appPoolName).Stop()
                srvmgr.CommitChanges()
                ' The manager is read again after the commit, so the restart in the Finally uses a
                ' fresh instance.
                srvmgr = getServerManager(siteName)
            Catch ex As Exception
                ' Only the inner message is kept, prefixed with the pool name.
                Throw New Exception("Error stopping application pool " & appPoolName & ":" & ControlChars.NewLine & ex.Message)
            End Try
            Try
                ' This is a move, not a copy: after it, currentPhysicalPath no longer holds the
                ' running files.
                moveDirectoryAbsolute(currentPhysicalPath, newCurrentPhysicalPath)
            Catch ex As Exception
                Throw ex
            End Try
            Log(String.Format("AutoUpdaterService.doSetCurrentVersion_doCopyCurrentFiles.Exit.siteName={0};appPoolName={1};currentPhysicalPath={2};newCurrentPhysicalPath={3}", siteName, appPoolName, currentPhysicalPath, newCurrentPhysicalPath), EventLogEntryType.Information)
        Catch ex As Exception
            Log(String.Format("AutoUpdaterService.doSetCurrentVersion_doCopyCurrentFiles.ERROR.{0}", ex.ToString()), EventLogEntryType.Error)
            Throw ex
        Finally
            Try
                Dim succeeded As Boolean = True
                Dim retries As Integer = 0
                ' Retries only on COMException. Any other exception leaves the loop at once and is
                ' wrapped below. If it is thrown here, it replaces whatever exception the Try was
                ' already propagating.
                Do
                    Try
                        succeeded = True
                        ' Start is called only when the pool is not already running; CommitChanges
                        ' runs either way.
                        If srvmgr.ApplicationPools(appPoolName).State <> ObjectState.Started Then
                            srvmgr.ApplicationPools(appPoolName).Start()
                        End If
                        srvmgr.CommitChanges()
                    Catch ex As System.Runtime.InteropServices.COMException
                        Log(String.Format("AutoUpdaterService.doSetCurrentVersion_doCopyCurrentFiles.EXCEPTION.Retry {0}.Message {1}", retries, ex.Message), EventLogEntryType.Warning)
                        succeeded = False
                        retries += 1
                        ' Trace: the first failure sets retries to 1 and sleeps 5 s, and the
                        ' sixteenth sets it to 16, which exceeds 15 and throws. That makes at most
                        ' 16 attempts and 75 s of waiting.
                        If retries > 15 Then
                            Throw New Exception(ex.ToString())
                        Else
                            Thread.Sleep(5000)
                        End If
                    End Try
                Loop Until succeeded
                srvmgr = getServerManager(siteName)
            Catch ex As Exception
                Throw New Exception("Error restarting application pool " & appPoolName & ":" & ControlChars.NewLine & ex.ToString())
            End Try
        End Try

    End Sub

    ''' <summary>
    ''' The side-by-side path of a version, as getInstalledVersions lists it: "/Shop_1_2_0".
    ''' </summary>
    Private Shared Function getOldVirtualPath(internalProjectName As String, version As String) As String
        Return "/" & internalProjectName & "_" & version.Replace(".", "_")
    End Function

    ''' <summary>
    ''' The folder of a version beside the current one's: for "...\Shop\" and 1.2.0,
    ''' "...\Shop_1_2_0".
    ''' </summary>
    Private Shared Function getOldPhysicalPath(currentDir As DirectoryInfo, internalProjectName As String, version As String) As String
        Return Path.Combine(currentDir.Parent.FullName, internalProjectName & "_" & version.Replace(".", "_"))
    End Function

    ''' <summary>
    ''' True, with Cfg waiting for the caller's answer and the warning in its text, when the switch
    ''' needs confirmation: a new version lower than the current one, whose databases are older
    ''' than the current data. The caller confirms by calling again with forceUpdate.
    ''' </summary>
    Private Function checkSetVersionWarnings(projectName As String, siteName As String, currentPhysicalPath As String, currentVirtualPath As String, packageName As String, currentVersion As String, newVersion As String) As Boolean
        ' NuGetVersion compares versions numerically, so 1.10.0 ranks above 1.9.0, unlike a string
        ' compare. Equal versions need no confirmation. Parse throws on a malformed version, and
        ' the driver's Catch then sees stepInit and undoes nothing.
        If NuGet.Versioning.NuGetVersion.Parse(newVersion) < NuGet.Versioning.NuGetVersion.Parse(currentVersion) Then
            Cfg.StatusText = "Version " & newVersion & " is lower than the current version " & currentVersion & ": its databases are older than the current data. Call again with forceUpdate to switch."
            ' Cfg is left waiting and Status is not changed, so the caller can show the text and
            ' ask for confirmation.
            Cfg.State = AutoUpdaterState.eStateWaitingForResponse
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Performs the switch on the Cfg thread. The parameters name the site, the running and new
    ''' versions with their virtual and physical paths, and the running database. Each completed
    ''' forward step updates autoUpdaterSetCurrentVersionStep. On failure, the Catch undoes the
    ''' recorded steps, sets Cfg to an error state and throws a FaultException that carries the
    ''' original message plus any undo errors.
    ''' </summary>
    Private Sub doSetCurrentVersion(ByVal projectName As String, ByVal siteName As String, ByVal packageName As String, ByVal currentVersion As String, ByVal currentVirtualPath As String, ByVal currentPhysicalPath As String, ByVal newVersion As String, ByVal newVirtualPath As String, ByVal newPhysicalPath As String, ByVal currentDBName As String, ByVal masterConnectionString As String)
        Dim smgr As ServerManager = Nothing
        Dim site As Site = Nothing
        ' Holds the last step that finished, not the one in progress. A failure inside a step
        ' therefore leaves the previous value, and the Catch undoes from there.
        Dim autoUpdaterSetCurrentVersionStep As AutoUpdaterSetCurrentVersionSteps = AutoUpdaterSetCurrentVersionSteps.stepInit

        Dim oldVirtualPath As String = Nothing
        Dim oldPhysicalPath As String = Nothing  'obrivia-Studio-20140915-152038.20140916-084140'
        Dim oldDBName As String = Nothing
        Dim newDBName As String = Nothing
        Dim currentApppool As String = Nothing
        ' The running version's DisableCronJobs, read below; the undo of its config puts it back.
        Dim disableCronJobs As Object = Nothing

        ' The normalized name builds every derived name: old and new databases, side-by-side
        ' paths. The raw projectName appears only in log text and the warning check.
        Dim normalizedProjectName As String = NormalizeString(projectName)
        Dim log1 As String = Nothing

        Try
            ' MISSATGES D'AVISOS CAP AL SEGON PLA
            If Not Cfg.UpdateForceUpdate Then
                Cfg.StatusText = "Checking for warnings"
                ' es mes fora del constructor perque l'objecte cfg nomes es pot tenir dins el thread
                If checkSetVersionWarnings(projectName, siteName, currentPhysicalPath, currentVirtualPath, packageName, currentVersion, newVersion) Then
                    ' Nothing has changed yet, so returning leaves the site and databases as they
                    ' were.
                    Return
                End If
            End If

            Cfg.StatusText = "Updating configuration"

            log1 = "WelveTia.SetCurrentVersion.Enter:projectName={0};siteName={1};packageName={2};currentVersion={3};currentVirtualPath={4};currentPhysicalPath={5};newVersion={6};newVirtualPath={7};newPhysicalPath={8};currentDBName={9}"
            log1 = String.Format(log1, projectName, siteName, packageName, currentVersion, currentVirtualPath, currentPhysicalPath, newVersion, newVirtualPath, newPhysicalPath, currentDBName)
            Log(log1, EventLogEntryType.Information)

            ' A trailing separator makes DirectoryInfo treat the path as the folder itself, so
            ' Parent below is its containing folder. For example, D:\web\Shop becomes
            ' D:\web\Shop\, and the old path becomes D:\web\Shop_1_2_0\.
            If Not currentPhysicalPath.EndsWith("\") Then
                currentPhysicalPath = currentPhysicalPath & "\"
            End If
            If Not newPhysicalPath.EndsWith("\") Then
                newPhysicalPath = newPhysicalPath & "\"
            End If

            ' An empty third argument names the main database. The data-model loop below passes
            ' each DacPacName instead.
            oldDBName = getOldDatabaseName(normalizedProjectName, currentVersion, "")
            newDBName = getNewDatabaseName(normalizedProjectName, newVersion, "")

            smgr = getServerManager(siteName)
            site = getSite(smgr, siteName)

            ' If no application exists at currentVirtualPath, this is Nothing and the read of
            ' ApplicationPoolName below throws while the step is still stepInit.
            Dim currentApp As Application = site.Applications(currentVirtualPath)
            oldVirtualPath = getOldVirtualPath(normalizedProjectName, currentVersion)

            Dim di As New DirectoryInfo(currentPhysicalPath)
            oldPhysicalPath = getOldPhysicalPath(di, normalizedProjectName, currentVersion)
            If Not oldPhysicalPath.EndsWith("\") Then oldPhysicalPath = oldPhysicalPath & "\"

            'eliminem el path de el las versiones anteriores a la actual que hayan quedado descargadas
            deleteDirectoryAbsolute(oldPhysicalPath)

            ' Called with the name the current database is about to take, before that rename runs.
            doDeleteDatabase(masterConnectionString, oldDBName)
            ' After the commit, the manager, the site and currentApp are read again, so later edits do
            ' not run on objects from the committed instance.
            If site.Applications(oldVirtualPath) IsNot Nothing Then
                Dim tmpApp As Application = site.Applications(oldVirtualPath)
                ' An application already at the side-by-side virtual path is removed, leaving that
                ' path free for the retired version.
                site.Applications.Remove(tmpApp)
                smgr.CommitChanges()

                smgr = getServerManager(siteName)
                site = getSite(smgr, siteName)
                currentApp = site.Applications(currentVirtualPath)
            End If


            ' The pool name is captured once, before any config change. The same pool is stopped,
            ' started and restarted for both the retired and the new files.
            currentApppool = currentApp.ApplicationPoolName

            ' Progress runs from 90 in steps of 2 up to 98, then jumps to 100 at the end.
            Dim progress0 As Integer = 90
            Cfg.Progress = progress0
            Cfg.StatusText = "Renaming old database"
            Log("WelveTia.doSetCurrentVersion." & Cfg.StatusText, EventLogEntryType.Information)
            ' Order matters: the current database must leave currentDBName before the new one can
            ' be renamed to it.
            doSetCurrentVersion_doRenameCurrentDatabase(masterConnectionString, currentDBName, oldDBName)
            autoUpdaterSetCurrentVersionStep = AutoUpdaterSetCurrentVersionSteps.stepRenamedCurrentDatabase

            Cfg.Progress = progress0 + 2
            Cfg.StatusText = "Renaming new database"
            Log("WelveTia.doSetCurrentVersion." & Cfg.StatusText, EventLogEntryType.Information)
            doSetCurrentVersion_doRenameNewDatabase(masterConnectionString, newDBName, currentDBName)
            autoUpdaterSetCurrentVersionStep = AutoUpdaterSetCurrentVersionSteps.stepRenamedNewDatabase


            'Renombrar todos los adicionales
            If Cfg.DataModels IsNot Nothing AndAlso Cfg.DataModels.Count > 0 Then
                ' Only models marked both for update and for backup are swapped. Each uses its own
                ' master connection string, and its dbName is handed to the new version while the
                ' running copy takes the old-version name built from its DacPacName.
                For Each dbItem As ObriviaDataModel In Cfg.DataModels

                    If dbItem.UpdateDataModel AndAlso dbItem.BackupDataModel Then
                        Cfg.StatusText = "Renaming old database " & dbItem.dbName
                        doSetCurrentVersion_doRenameCurrentDatabase(dbItem.MasterConnectionString, dbItem.dbName, getOldDatabaseName(normalizedProjectName, currentVersion, dbItem.DacPacName))
                        Cfg.StatusText = "Renaming new database " & dbItem.dbName
                        doSetCurrentVersion_doRenameNewDatabase(dbItem.MasterConnectionString, getNewDatabaseName(normalizedProjectName, newVersion, dbItem.DacPacName), dbItem.dbName)
                    End If
                Next
            End If

            ' The running version's config is opened here, while its files are still in place
            ' under currentVirtualPath.
            Dim wconfig As Microsoft.Web.Administration.Configuration = currentApp.GetWebConfiguration()
            ' DisableCronJobs is read from the running version's config before its files move. It
            ' is passed to the new config so the new version keeps the same value, and it stays
            ' Nothing if the key is absent.
            ' buscamos el valor desde la web que no deseamos renombrar
            For Each appSetting As Microsoft.Web.Administration.ConfigurationElement In wconfig.GetSection("appSettings").GetCollection()
                If appSetting.GetAttribute("Key") IsNot Nothing Then
                    ' Under Option Compare Text this comparison ignores case. If several entries
                    ' match, the last one read wins.
                    If (appSetting.GetAttribute("Key").Value.ToString() = "DisableCronJobs") Then
                        disableCronJobs = appSetting.GetAttribute("Value").Value

                    End If
                End If
            Next

            Cfg.Progress = progress0 + 4
            Cfg.StatusText = "Renaming old site"
            Log("WelveTia.doSetCurrentVersion." & Cfg.StatusText, EventLogEntryType.Information)
            ' After this call, the running files sit in oldPhysicalPath and currentPhysicalPath is
            ' empty for the new files.
            doSetCurrentVersion_doCopyCurrentFiles(smgr, siteName, currentApppool, currentPhysicalPath, oldPhysicalPath)
            autoUpdaterSetCurrentVersionStep = AutoUpdaterSetCurrentVersionSteps.stepCopiedCurrentFiles

            ' Points the retired version at its side-by-side virtual path, physical folder and
            ' renamed database.
            doSetCurrentVersion_doModifyCurrentConfig(smgr, siteName, currentVirtualPath, oldVirtualPath, oldPhysicalPath, oldDBName, normalizedProjectName, currentVersion)
            autoUpdaterSetCurrentVersionStep = AutoUpdaterSetCurrentVersionSteps.stepModifiedCurrentConfig

            ' - Renombramos la web nueva a la que estaba le quitamos el virtual path
            Cfg.Progress = progress0 + 6
            Cfg.StatusText = "Renaming new site"
            Log("WelveTia.doSetCurrentVersion." & Cfg.StatusText, EventLogEntryType.Information)
            ' Moves the new version's files from newPhysicalPath into the folder the site already
            ' serves.
            doSetCurrentVersion_doCopyNewFiles(smgr, siteName, currentApppool, currentPhysicalPath, newPhysicalPath)
            autoUpdaterSetCurrentVersionStep = AutoUpdaterSetCurrentVersionSteps.stepCopiedNewFiles

            ' The new version takes over the current virtual path, folder and database name, and
            ' receives the DisableCronJobs value read above.
            doSetCurrentVersion_doModifyNewConfig(smgr, siteName, newVirtualPath, currentVirtualPath, currentPhysicalPath, currentDBName, disableCronJobs)
            autoUpdaterSetCurrentVersionStep = AutoUpdaterSetCurrentVersionSteps.stepModifiedNewConfig
            ' si generamos el path con la nueva fecha tenemos que 
            ' borrar la carpeta si estuviera inicialmente vacia
            Try
                ' A failure here only logs a warning: the switch itself is already complete, and
                ' the step stays stepModifiedNewConfig.
                deleteDirectoryAbsolute(newPhysicalPath)
            Catch ex As Exception
                Log("Error deleting directory " & newPhysicalPath & "." & ex.Message, EventLogEntryType.Warning)
            End Try


            Cfg.Progress = progress0 + 8
            Cfg.StatusText = "Restarting application pool: " & currentApppool
            Log("WelveTia.doSetCurrentVersion." & Cfg.StatusText, EventLogEntryType.Information)
            ' If the restart throws, the Catch sees stepModifiedNewConfig and leaves the switch in
            ' place.
            doSetCurrentVersion_restartPool(smgr, siteName, currentApppool)
            ' Success: state finished-ok, progress 100 and an empty status text, which the error
            ' path mirrors with finished-error.
            Cfg.State = AutoUpdaterState.eStateFinishedOk
            Cfg.Status = AutoUpdaterStatus.eStatusFinished
            Cfg.Progress = 100
            Cfg.StatusText = ""

            log1 = "WelveTia.SetCurrentVersion.Success:projectName={0};siteName={1};packageName={2};currentVersion={3};currentVirtualPath={4};currentPhysicalPath={5};newVersion={6};newVirtualPath={7};newPhysicalPath={8};currentDBName={9}"
            log1 = String.Format(log1, projectName, siteName, packageName, currentVersion, currentVirtualPath, currentPhysicalPath, newVersion, newVirtualPath, newPhysicalPath, currentDBName)
            Log(log1, EventLogEntryType.Information)

        Catch ex As Exception
            ' Collects the message of each undo that fails, so one failed undo does not stop the
            ' others and all of them reach the caller.
            Dim exDesc As String = ""

            Try
                ' The data models are renamed after stepRenamedNewDatabase, in no step of their own.
                If autoUpdaterSetCurrentVersionStep >= AutoUpdaterSetCurrentVersionSteps.stepRenamedNewDatabase AndAlso autoUpdaterSetCurrentVersionStep < AutoUpdaterSetCurrentVersionSteps.stepModifiedNewConfig Then
                    Try
                        doSetCurrentVersion_undoRenameDataModels(normalizedProjectName, currentVersion, newVersion)
                    Catch ex2 As Exception
                        exDesc &= "Additional error undoing actions." & ex2.Message & ControlChars.NewLine
                    End Try
                End If
                ' Each case undoes its own step and every earlier one, newest first, each in its
                ' own Try.
                Select Case autoUpdaterSetCurrentVersionStep

                    ' The failure came while renaming the new database. Both renames are undone:
                    ' the new name is reversed first, then the current one.
                    Case AutoUpdaterSetCurrentVersionSteps.stepRenamedCurrentDatabase

                        Try
                            doSetCurrentVersion_undoRenameNewDatabase(masterConnectionString, newDBName, currentDBName)
                        Catch ex2 As Exception
                            exDesc &= "Additional error undoing actions." & ex2.Message & ControlChars.NewLine
                        End Try
                        Try
                            doSetCurrentVersion_undoRenameCurrentDatabase(masterConnectionString, currentDBName, oldDBName)
                        Catch ex2 As Exception
                            exDesc &= "Additional error undoing actions." & ex2.Message & ControlChars.NewLine
                        End Try

                    ' The failure came after the renames: in the data models, the config read or
                    ' the move of the current files. That move is undone before the two renames.
                    Case AutoUpdaterSetCurrentVersionSteps.stepRenamedNewDatabase

                        Try
                            doSetCurrentVersion_undoCopyCurrentFiles(smgr, siteName, currentApppool, currentPhysicalPath, oldPhysicalPath)
                        Catch ex2 As Exception
                            exDesc &= "Additional error undoing actions." & ex2.Message & ControlChars.NewLine
                        End Try

                        Try
                            doSetCurrentVersion_undoRenameNewDatabase(masterConnectionString, newDBName, currentDBName)
                        Catch ex2 As Exception
                            exDesc &= "Additional error undoing actions." & ex2.Message & ControlChars.NewLine
                        End Try
                        Try
                            doSetCurrentVersion_undoRenameCurrentDatabase(masterConnectionString, currentDBName, oldDBName)
                        Catch ex2 As Exception
                            exDesc &= "Additional error undoing actions." & ex2.Message & ControlChars.NewLine
                        End Try

                    ' The failure came in doModifyCurrentConfig. The retired version's config is
                    ' restored with the saved DisableCronJobs, after its files are moved back.
                    Case AutoUpdaterSetCurrentVersionSteps.stepCopiedCurrentFiles

                        Try
                            doSetCurrentVersion_undoCopyCurrentFiles(smgr, siteName, currentApppool, currentPhysicalPath, oldPhysicalPath)
                        Catch ex2 As Exception
                            exDesc &= "Additional error undoing actions." & ex2.Message & ControlChars.NewLine
                        End Try
                        Try
                            doSetCurrentVersion_undoModifyCurrentConfig(smgr, siteName, currentVirtualPath, oldVirtualPath, currentPhysicalPath, currentDBName, disableCronJobs)
                        Catch ex2 As Exception
                            exDesc &= "Additional error undoing actions." & ex2.Message & ControlChars.NewLine
                        End Try

                        Try
                            doSetCurrentVersion_undoRenameNewDatabase(masterConnectionString, newDBName, currentDBName)
                        Catch ex2 As Exception
                            exDesc &= "Additional error undoing actions." & ex2.Message & ControlChars.NewLine
                        End Try
                        Try
                            doSetCurrentVersion_undoRenameCurrentDatabase(masterConnectionString, currentDBName, oldDBName)
                        Catch ex2 As Exception
                            exDesc &= "Additional error undoing actions." & ex2.Message & ControlChars.NewLine
                        End Try

                    ' The failure came while the new files were being moved. They are moved back
                    ' out before the current files return.
                    Case AutoUpdaterSetCurrentVersionSteps.stepModifiedCurrentConfig

                        Try
                            doSetCurrentVersion_undoCopyNewFiles(smgr, siteName, currentApppool, currentPhysicalPath, newPhysicalPath)
                        Catch ex2 As Exception
                            exDesc &= "Additional error undoing actions." & ex2.Message & ControlChars.NewLine
                        End Try

                        Try
                            doSetCurrentVersion_undoCopyCurrentFiles(smgr, siteName, currentApppool, currentPhysicalPath, oldPhysicalPath)
                        Catch ex2 As Exception
                            exDesc &= "Additional error undoing actions." & ex2.Message & ControlChars.NewLine
                        End Try
                        Try
                            doSetCurrentVersion_undoModifyCurrentConfig(smgr, siteName, currentVirtualPath, oldVirtualPath, currentPhysicalPath, currentDBName, disableCronJobs)
                        Catch ex2 As Exception
                            exDesc &= "Additional error undoing actions." & ex2.Message & ControlChars.NewLine
                        End Try

                        Try
                            doSetCurrentVersion_undoRenameNewDatabase(masterConnectionString, newDBName, currentDBName)
                        Catch ex2 As Exception
                            exDesc &= "Additional error undoing actions." & ex2.Message & ControlChars.NewLine
                        End Try
                        Try
                            doSetCurrentVersion_undoRenameCurrentDatabase(masterConnectionString, currentDBName, oldDBName)
                        Catch ex2 As Exception
                            exDesc &= "Additional error undoing actions." & ex2.Message & ControlChars.NewLine
                        End Try

                    ' The failure came in doModifyNewConfig; the same undo list as the previous
                    ' case runs.
                    Case AutoUpdaterSetCurrentVersionSteps.stepCopiedNewFiles

                        Try
                            doSetCurrentVersion_undoCopyNewFiles(smgr, siteName, currentApppool, currentPhysicalPath, newPhysicalPath)
                        Catch ex2 As Exception
                            exDesc &= "Additional error undoing actions." & ex2.Message & ControlChars.NewLine
                        End Try

                        Try
                            doSetCurrentVersion_undoCopyCurrentFiles(smgr, siteName, currentApppool, currentPhysicalPath, oldPhysicalPath)
                        Catch ex2 As Exception
                            exDesc &= "Additional error undoing actions." & ex2.Message & ControlChars.NewLine
                        End Try
                        Try
                            doSetCurrentVersion_undoModifyCurrentConfig(smgr, siteName, currentVirtualPath, oldVirtualPath, currentPhysicalPath, currentDBName, disableCronJobs)
                        Catch ex2 As Exception
                            exDesc &= "Additional error undoing actions." & ex2.Message & ControlChars.NewLine
                        End Try

                        Try
                            doSetCurrentVersion_undoRenameNewDatabase(masterConnectionString, newDBName, currentDBName)
                        Catch ex2 As Exception
                            exDesc &= "Additional error undoing actions." & ex2.Message & ControlChars.NewLine
                        End Try
                        Try
                            doSetCurrentVersion_undoRenameCurrentDatabase(masterConnectionString, currentDBName, oldDBName)
                        Catch ex2 As Exception
                            exDesc &= "Additional error undoing actions." & ex2.Message & ControlChars.NewLine
                        End Try

                    ' Nothing is undone here, including the deletion of the leftover folder,
                    ' database and application that ran before the first rename.
                    Case AutoUpdaterSetCurrentVersionSteps.stepInit
                    ' Reached when doSetCurrentVersion_restartPool, or a line after it, throws.
                    Case AutoUpdaterSetCurrentVersionSteps.stepModifiedNewConfig
                        ' no es pot fer res, perque es l'ultim pas anterior al deploy
                        ' en principi aqui no hauria d'arribar mai
                    Case Else

                End Select
            Catch ex2 As Exception
                ' This replaces exDesc rather than appending to it, so messages gathered before
                ' the escaping error are dropped.
                exDesc = ".ADDITIONAL ERROR UNDOING ACTIONS (STEP " & autoUpdaterSetCurrentVersionStep.ToString() & "):" & ex2.Message
            End Try

            ' Wrapped so that a failure while recording the error cannot hide the original
            ' exception thrown below.
            Try
                Cfg.ErrorTrace = ex.ToString
                Cfg.ErrorMessage = ex.Message
                Cfg.State = AutoUpdaterState.eStateFinishedError
                Cfg.Status = AutoUpdaterStatus.eStatusFinished
                Cfg.Progress = 100
                Cfg.StatusText = ""

                log1 = "WelveTia.SetCurrentVersion.Error:projectName={0};siteName={1};packageName={2};currentVersion={3};currentVirtualPath={4};currentPhysicalPath={5};newVersion={6};newVirtualPath={7};newPhysicalPath={8};currentDBName={9}"
                log1 = String.Format(log1, projectName, siteName, packageName, currentVersion, currentVirtualPath, currentPhysicalPath, newVersion, newVirtualPath, newPhysicalPath, currentDBName)
                Log(log1, EventLogEntryType.Error)


                Log(ex.ToString(), EventLogEntryType.Error)
            Catch
                ' no puede pasar
            End Try
            ' A FaultException reaches the service client. Its message is the original error
            ' followed by any undo failures.
            Throw New FaultException(ex.Message & exDesc)
        End Try

    End Sub

End Class
