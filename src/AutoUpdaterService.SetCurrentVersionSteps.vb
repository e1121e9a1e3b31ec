' Switches a site's live release and can undo each part of that switch, using IIS through
' ServerManager, web.config edits and SQL Server renames. The forward steps move the live
' application to newCurrentPath with cron jobs disabled and its connection strings pointed at the
' databases renamed aside. They stop the pool and move the new release's files into the live
' folder, then put the new application on the live path with live database names and restart its
' pool. Each undo step reverses one of these; when Cfg.Operation is eOperationInstallApplication
' it also deletes the new databases, folders and application entries. Every step re-fetches the
' ServerManager with getServerManager after CommitChanges, and all steps read Cfg.DataModels and
' Cfg.Operation.
Option Compare Text
Option Explicit On
Option Strict On
Imports System
Imports System.Diagnostics
Imports System.Data.SqlClient
Imports System.Collections.Generic
Imports System.IO
Imports System.IO.Compression
Imports System.Xml
Imports System.Configuration
Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.Diagnostics.Eventing.Reader
Imports System.ServiceProcess
Imports System.Threading
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Security.Cryptography
Imports Newtonsoft.Json
Imports Microsoft.SqlServer.Management.Smo
Imports System.Data.Common
Imports Microsoft.Web.Administration

Partial Class AutoUpdaterService
    Implements IAutoUpdaterService

#Region "Private Methods"

#Region "DoSetCurrentVersion  do[SomeAction]"

    ''' <summary>
    ''' Moves the live application from currentPath to newCurrentPath and its folder to
    ''' newCurrentPhysicalPath. It then sets DisableCronJobs to true and points ConfConnectionString
    ''' at oldDbname. Each backed-up data model's connection string is pointed at its
    ''' getOldDatabaseName name, so the moved copy keeps working against the databases renamed
    ''' aside.
    ''' </summary>
    Private Sub doSetCurrentVersion_doModifyCurrentConfig(srvMgr As Microsoft.Web.Administration.ServerManager, siteName As String, currentPath As String, newCurrentPath As String, newCurrentPhysicalPath As String, oldDbname As String, internalProjectName As String, currentVersion As String)
        Try
            ' The application is found by its virtual path; path and physical path change together
            ' and are committed in one CommitChanges.
            Dim targetApp As Microsoft.Web.Administration.Application = getSite(srvMgr, siteName).Applications(currentPath)
            targetApp.Path = newCurrentPath
            targetApp.VirtualDirectories.First().PhysicalPath = newCurrentPhysicalPath
            srvMgr.CommitChanges()

            ' The commit above moved the application, so it is now found only under
            ' newCurrentPath.
            srvMgr = getServerManager(siteName)
            targetApp = getSite(srvMgr, siteName).Applications(newCurrentPath)
            Dim conf As Microsoft.Web.Administration.Configuration = targetApp.GetWebConfiguration()
            ' A FileNotFoundException raised while reading appSettings or opening the file through
            ' getConfigurationWebConfig lands in the XML fallback below. GetWebConfiguration on
            ' the line above is outside this Try.
            Try
                Dim appSettingsSection As Microsoft.Web.Administration.ConfigurationElement = conf.GetSection("appSettings")
                Dim appSettingsCollection As Microsoft.Web.Administration.ConfigurationElementCollection = appSettingsSection.GetCollection()
                For Each element As Microsoft.Web.Administration.ConfigurationElement In appSettingsCollection
                    Dim key As ConfigurationAttribute = element.GetAttribute("Key")
                    If Not key Is Nothing Then
                        ' Option Compare Text makes these = comparisons case-insensitive, so
                        ' "False" is also turned into "true"; any other value, such as "0", is
                        ' left unchanged.
                        If key.Value.ToString() = "DisableCronJobs" Then
                            Dim value As ConfigurationAttribute = element.GetAttribute("Value")
                            If Not value Is Nothing Then
                                If value.Value.ToString() = "false" Then
                                    value.Value = "true"
                                End If
                            End If
                        End If
                    End If
                Next
                ' appSettings are committed before the connection strings are touched, so a
                ' failure further down still leaves cron jobs disabled.
                srvMgr.CommitChanges()

                ' A second view of the same web.config, through System.Configuration, is used
                ' because the connection strings are edited and protected there.
                Dim webconf = getConfigurationWebConfig(targetApp)
                Dim conString As ConnectionStringsSection = webconf.ConnectionStrings
                For Each conStrObj As ConnectionStringSettings In conString.ConnectionStrings
                    ' SqlConnectionStringBuilder parses the string and writes it back with every
                    ' other keyword kept; only the catalog and TrustServerCertificate change.
                    If Not conStrObj.Name Is Nothing AndAlso conStrObj.Name = "ConfConnectionString" Then
                        Dim sqlcStr As SqlConnectionStringBuilder
                        sqlcStr = New SqlConnectionStringBuilder(conStrObj.ConnectionString)
                        sqlcStr.TrustServerCertificate = True
                        sqlcStr.InitialCatalog = oldDbname
                        conStrObj.ConnectionString = sqlcStr.ConnectionString

                    Else
                        ' Names match case-insensitively through ToLower, and a model must have
                        ' both UpdateDataModel and BackupDataModel set. The query is deferred, so
                        ' Count and (0) each run it, and the first match's DacPacName is used.
                        Dim myDataModelQ = From myDataModel In Cfg.DataModels
                                           Where myDataModel.Name.ToLower().Equals(conStrObj.Name.ToLower()) AndAlso myDataModel.UpdateDataModel AndAlso myDataModel.BackupDataModel
                                           Select myDataModel
                        If myDataModelQ.Count > 0 Then
                            Dim csb As DbConnectionStringBuilder
                            If conStrObj.ProviderName.ToLower() = "oracle.manageddataaccess.client" Then
                                csb = New Oracle.ManagedDataAccess.Client.OracleConnectionStringBuilder(conStrObj.ConnectionString)
                                ' Oracle entries are rebuilt from only Data Source, User Id and
                                ' Password. Any other keyword is dropped and no database name is
                                ' changed.
                                Dim connectionString As String = String.Format("Data Source={0};User Id={1};Password={2};", DirectCast(csb, Oracle.ManagedDataAccess.Client.OracleConnectionStringBuilder).DataSource, DirectCast(csb, Oracle.ManagedDataAccess.Client.OracleConnectionStringBuilder).UserID, DirectCast(csb, Oracle.ManagedDataAccess.Client.OracleConnectionStringBuilder).Password)
                                conStrObj.ConnectionString = connectionString
                            Else
                                csb = New SqlConnectionStringBuilder(conStrObj.ConnectionString)
                                DirectCast(csb, SqlConnectionStringBuilder).TrustServerCertificate = True
                                ' This is the same name that undoRenameDataModels later looks for
                                ' when it renames the databases back.
                                DirectCast(csb, SqlConnectionStringBuilder).InitialCatalog = getOldDatabaseName(internalProjectName, currentVersion, myDataModelQ(0).DacPacName)
                                conStrObj.ConnectionString = csb.ConnectionString
                            End If
                        End If
                    End If
                Next
                ' The section is encrypted with the RSA provider only when it is not already
                ' protected; Save then writes it out either way.
                If Not conString.SectionInformation.IsProtected Then
                    conString.SectionInformation.ProtectSection("RsaProtectedConfigurationProvider")
                End If
                webconf.Save()
            Catch ex_fnfe As FileNotFoundException
                ' The fallback edits Web.config under newCurrentPhysicalPath as raw XML. It
                ' applies no section protection, and it handles every matched data-model entry
                ' with SqlConnectionStringBuilder without checking the provider.
                Dim xmlDoc As XmlDocument = New XmlDocument()
                Dim fullWebConfigPath As String = Path.Combine(newCurrentPhysicalPath, "Web.config")
                xmlDoc.Load(fullWebConfigPath)
                Dim rootNode As XmlNode = xmlDoc.DocumentElement.Item("connectionStrings")
                ' Each child of connectionStrings is cast to XmlElement; only entries that carry a
                ' name attribute are examined.
                For Each conStrObj As XmlElement In rootNode.ChildNodes
                    If conStrObj.HasAttribute("name") Then
                        If conStrObj.Attributes("name").Value = "ConfConnectionString" Then
                            Dim sqlcStr As SqlConnectionStringBuilder
                            sqlcStr = New SqlConnectionStringBuilder(conStrObj.Attributes("connectionString").Value)
                            sqlcStr.TrustServerCertificate = True
                            sqlcStr.InitialCatalog = oldDbname
                            conStrObj.Attributes("connectionString").Value = sqlcStr.ConnectionString
                        Else
                            Dim myDataModelQ = From myDataModel In Cfg.DataModels
                                               Where myDataModel.Name.ToLower().Equals(conStrObj.Attributes("name").Value.ToLower()) AndAlso myDataModel.UpdateDataModel AndAlso myDataModel.BackupDataModel
                                               Select myDataModel
                            If myDataModelQ.Count > 0 Then
                                Dim sqlcStr As SqlConnectionStringBuilder
                                sqlcStr = New SqlConnectionStringBuilder(conStrObj.Attributes("connectionString").Value)
                                sqlcStr.TrustServerCertificate = True
                                sqlcStr.InitialCatalog = getOldDatabaseName(internalProjectName, currentVersion, myDataModelQ(0).DacPacName)
                                conStrObj.Attributes("connectionString").Value = sqlcStr.ConnectionString
                            End If
                        End If
                    End If
                Next
                xmlDoc.Save(fullWebConfigPath)
            End Try


            srvMgr = getServerManager(siteName)
        Catch ex As Exception
            ' The full exception text is logged before the same exception goes back to the caller.
            Log(String.Format("AutoUpdaterService.doSetCurrentVersion_doModifyCurrentConfig.ERROR.{0}", ex.ToString()), EventLogEntryType.Error)
            Throw ex
        End Try
    End Sub


    ''' <summary>
    ''' Stops the pool, moves the new release's files into the live folder, and in Finally always
    ''' starts the pool again, whether or not the move worked.
    ''' </summary>
    Private Sub doSetCurrentVersion_doCopyNewFiles(srvMgr As Microsoft.Web.Administration.ServerManager, siteName As String, appPoolName As String, currentPhysicalPath As String, newPhysicalPath As String)
        Try
            Log(String.Format("AutoUpdaterService.doSetCurrentVersion_doCopyNewFiles.Enter.siteName={0};appPoolName={1};currentPhysicalPath={2};newPhysicalPath={3}", siteName, appPoolName, currentPhysicalPath, newPhysicalPath), EventLogEntryType.Information)
            Try
                ' Stopping is committed before any file is touched, so a failure here aborts the
                ' move while the Finally still tries to start the pool.
                srvMgr.ApplicationPools(appPoolName).Stop()
                srvMgr.CommitChanges()
                srvMgr = getServerManager(siteName)
            Catch ex As Exception
                Throw New Exception("Error stopping application pool " & appPoolName & ":" & vbCrLf & ex.Message)
            End Try
            Try
                ' moveDirectoryAbsolute receives newPhysicalPath then currentPhysicalPath;
                ' doSetCurrentVersion_undoCopyNewFiles calls it with the two swapped.
                moveDirectoryAbsolute(newPhysicalPath, currentPhysicalPath)
            Catch ex As Exception
                Throw ex
            End Try
            Log(String.Format("AutoUpdaterService.doSetCurrentVersion_doCopyNewFiles.Exit.siteName={0};appPoolName={1};currentPhysicalPath={2};newPhysicalPath={3}", siteName, appPoolName, currentPhysicalPath, newPhysicalPath), EventLogEntryType.Information)

        Catch ex As Exception
            Log(String.Format("AutoUpdaterService.doSetCurrentVersion_doCopyNewFiles.ERROR.{0}", ex.ToString()), EventLogEntryType.Error)
            Throw ex
        Finally
            ' An exception thrown from this Finally replaces any exception that is already
            ' propagating from the Catch above.
            Try
                'now restart the application pool
                Dim bSuccess As Boolean = True
                Dim iRetries As Integer = 0
                ' Each pass sets bSuccess to True and only a COMException sets it to False. Any
                ' other exception leaves the loop at once and reaches the outer Catch.
                Do
                    Try
                        bSuccess = True
                        ' Start is called only when the pool is not already Started, but
                        ' CommitChanges runs on every attempt.
                        If srvMgr.ApplicationPools(appPoolName).State <> ObjectState.Started Then
                            srvMgr.ApplicationPools(appPoolName).Start()
                        End If
                        srvMgr.CommitChanges()
                    Catch ex As System.Runtime.InteropServices.COMException
                        Log(String.Format("AutoUpdaterService.doSetCurrentVersion_doCopyNewFiles.EXCEPTION.Retry {0}.Message {1}", iRetries, ex.Message), System.Diagnostics.EventLogEntryType.Warning)
                        bSuccess = False
                        iRetries += 1
                        ' iRetries becomes 16 on the sixteenth COMException, so there are at most
                        ' 16 attempts with 15 pauses of 5000 ms, 75 seconds in all, before the
                        ' error is thrown.
                        If iRetries > 15 Then
                            Throw New Exception(ex.ToString())
                        End If
                        System.Threading.Thread.Sleep(5000)
                    End Try

                Loop Until bSuccess
                srvMgr = getServerManager(siteName)
            Catch ex As Exception

                ' Any failure to start the pool, including the wrapped sixteenth COMException,
                ' reaches the caller under this message.
                Throw New Exception("Error restarting application pool " & appPoolName & ":" & vbCrLf & ex.ToString())
            End Try
        End Try

    End Sub


    ''' <summary>
    ''' Puts the new release's application on the live path and folder. It gives DisableCronJobs the
    ''' caller's saved value and points ConfConnectionString at currentDBName. Data-model entries
    ''' get their models' live dbName.
    ''' </summary>
    Private Sub doSetCurrentVersion_doModifyNewConfig(srvMgr As Microsoft.Web.Administration.ServerManager, siteName As String, newVirtualPath As String, currentVirtualPath As String, currentPhysicalPath As String, currentDBName As String, OldDisableCronJobs As Object)
        Try
            ' The srvMgr argument is replaced before use, so the caller may pass a manager it has
            ' already committed.
            srvMgr = getServerManager(siteName)
            Dim targetSite As Microsoft.Web.Administration.Site = getSite(srvMgr, siteName)
            Dim targetApp As Microsoft.Web.Administration.Application = targetSite.Applications(newVirtualPath)
            ' The application is looked up under newVirtualPath before the move and under
            ' currentVirtualPath after the commit.
            targetApp.Path = currentVirtualPath
            targetApp.VirtualDirectories.First().PhysicalPath = currentPhysicalPath
            srvMgr.CommitChanges()

            ' A committed manager is read-only, so a fresh one is fetched, and the application
            ' is looked up under its new path.
            srvMgr = getServerManager(siteName)
            targetApp = getSite(srvMgr, siteName).Applications(currentVirtualPath)
            Dim conf As Microsoft.Web.Administration.Configuration = targetApp.GetWebConfiguration()
            Dim appSettingsSection As Microsoft.Web.Administration.ConfigurationElement = conf.GetSection("appSettings")
            Dim appSettingsCollection As Microsoft.Web.Administration.ConfigurationElementCollection = appSettingsSection.GetCollection()
            For Each element As Microsoft.Web.Administration.ConfigurationElement In appSettingsCollection
                Dim key As ConfigurationAttribute = element.GetAttribute("Key")
                If Not key Is Nothing Then
                    If key.Value.ToString() = "DisableCronJobs" Then
                        Dim value As ConfigurationAttribute = element.GetAttribute("Value")
                        ' Whatever object the caller saved is written back as is, so cron jobs
                        ' resume exactly as they were set before the switch.
                        value.Value = OldDisableCronJobs
                    End If
                End If
            Next
            srvMgr.CommitChanges()

            Dim webconf = getConfigurationWebConfig(targetApp)
            Dim conString As ConnectionStringsSection = webconf.ConnectionStrings
            For Each conStrObj As ConnectionStringSettings In conString.ConnectionStrings
                ' ConfConnectionString is pointed at currentDBName, with TrustServerCertificate
                ' forced on as in the other steps.
                If Not conStrObj.Name Is Nothing AndAlso conStrObj.Name = "ConfConnectionString" Then
                    Dim sqlcStr As SqlConnectionStringBuilder
                    sqlcStr = New SqlConnectionStringBuilder(conStrObj.ConnectionString)
                    sqlcStr.TrustServerCertificate = True
                    sqlcStr.InitialCatalog = currentDBName
                    conStrObj.ConnectionString = sqlcStr.ConnectionString

                Else
                    ' Only the name is matched here, not the UpdateDataModel and BackupDataModel
                    ' flags. Every data model named in the file gets its live database.
                    Dim myDataModelQ = From myDataModel In Cfg.DataModels
                                       Where myDataModel.Name.ToLower().Equals(conStrObj.Name.ToLower())
                                       Select myDataModel
                    If myDataModelQ.Count > 0 Then
                        Dim csb As DbConnectionStringBuilder
                        If conStrObj.ProviderName.ToLower() = "oracle.manageddataaccess.client" Then
                            csb = New Oracle.ManagedDataAccess.Client.OracleConnectionStringBuilder(conStrObj.ConnectionString)
                            Dim connectionString As String = String.Format("Data Source={0};User Id={1};Password={2};", DirectCast(csb, Oracle.ManagedDataAccess.Client.OracleConnectionStringBuilder).DataSource, DirectCast(csb, Oracle.ManagedDataAccess.Client.OracleConnectionStringBuilder).UserID, DirectCast(csb, Oracle.ManagedDataAccess.Client.OracleConnectionStringBuilder).Password)
                            conStrObj.ConnectionString = connectionString
                        Else
                            csb = New SqlConnectionStringBuilder(conStrObj.ConnectionString)
                            DirectCast(csb, SqlConnectionStringBuilder).TrustServerCertificate = True
                            ' dbName is the model's live database name; after the renames, the new
                            ' release's databases hold these names.
                            DirectCast(csb, SqlConnectionStringBuilder).InitialCatalog = myDataModelQ(0).dbName
                            conStrObj.ConnectionString = csb.ConnectionString
                        End If
                    End If
                End If
            Next

            ' As in doSetCurrentVersion_doModifyCurrentConfig, the section is RSA-protected only
            ' when it is not protected yet.
            If Not conString.SectionInformation.IsProtected Then
                conString.SectionInformation.ProtectSection("RsaProtectedConfigurationProvider")
            End If
            webconf.Save()

        Catch ex As Exception
            ' The error is logged with its full text and then passed to the caller unchanged.
            Log(String.Format("AutoUpdaterService.doSetCurrentVersion_doModifyNewConfig.ERROR.{0}", ex.ToString()), EventLogEntryType.Error)
            Throw ex
        End Try
    End Sub


    ''' <summary>
    ''' Stops the pool and then, in Finally, starts it again with the same retry loop as
    ''' doSetCurrentVersion_doCopyNewFiles.
    ''' </summary>
    Private Sub doSetCurrentVersion_restartPool(srvMgr As Microsoft.Web.Administration.ServerManager, siteName As String, appPoolName As String)
        Try
            srvMgr.ApplicationPools(appPoolName).Stop()
            srvMgr.CommitChanges()
            srvMgr = getServerManager(siteName)
        Catch ex As Exception
            ' When stopping fails, this exception propagates only if the start in Finally then
            ' succeeds; otherwise the start error replaces it.
            Throw New Exception("Error restarting (stopping) application pool " & appPoolName & ":" & vbCrLf & ex.Message)
        Finally
            Try
                'now restart the application pool
                Dim bSuccess As Boolean = True
                Dim iRetries As Integer = 0
                ' Like the loop in doSetCurrentVersion_doCopyNewFiles, this allows up to 16
                ' attempts with 5000 ms between them before it gives up.
                Do
                    Try
                        bSuccess = True
                        If srvMgr.ApplicationPools(appPoolName).State <> ObjectState.Started Then
                            srvMgr.ApplicationPools(appPoolName).Start()
                        End If
                        srvMgr.CommitChanges()
                    Catch ex As System.Runtime.InteropServices.COMException
                        Log(String.Format("AutoUpdaterService.doSetCurrentVersion_restartPool.EXCEPTION.Retry {0}.Message {1}", iRetries, ex.Message), System.Diagnostics.EventLogEntryType.Warning)
                        bSuccess = False
                        iRetries += 1
                        If iRetries > 15 Then
                            Throw New Exception(ex.ToString())
                        End If
                        System.Threading.Thread.Sleep(5000)
                    End Try

                Loop Until bSuccess
                srvMgr = getServerManager(siteName)

            Catch ex As Exception
                ' Non-COM failures and the wrapped final COMException both leave here with the
                ' "(starting)" text.
                Throw New Exception("Error restarting (starting) application pool " & appPoolName & ":" & vbCrLf & ex.ToString())
            End Try
        End Try
    End Sub


    ''' <summary>
    ''' Gives the database renamed aside back its live name: oldDBName is renamed to currentDBName
    ''' on the server that masterConnectionString reaches.
    ''' </summary>
    Private Sub doSetCurrentVersion_undoRenameCurrentDatabase(masterConnectionString As String, currentDBName As String, oldDBName As String)
        Dim eMsg As String = Nothing
        Dim cmdText As String = ""
        Try
            eMsg = "WelveTia.doSetCurrentVersion_undoRenameCurrentDatabase.Enter:currentDBName={0};oldDBName={1}"
            eMsg = String.Format(eMsg, currentDBName, oldDBName)
            Log(eMsg, EventLogEntryType.Information)

            ' StatusText is updated before any SQL runs, so it shows this step even when the
            ' rename fails.
            Cfg.StatusText = "Renaming old database"

            Using conn As New SqlClient.SqlConnection(masterConnectionString)
                ' Doubling ] lets a name sit safely inside brackets, for example "a]b" becomes
                ' [a]]b]; Nothing becomes an empty name.
                Dim quotedOldName As String = If(oldDBName, "").Replace("]", "]]")
                Dim quotedCurrentName As String = If(currentDBName, "").Replace("]", "]]")
                ' One batch: SINGLE_USER WITH ROLLBACK IMMEDIATE rolls back and ends other
                ' sessions so the rename can proceed. MODIFY NAME renames the database, and the
                ' last statement must address it under its new name to restore MULTI_USER.
                cmdText = "ALTER DATABASE  [" & quotedOldName & "] SET SINGLE_USER WITH ROLLBACK IMMEDIATE;" &
                "ALTER DATABASE [" & quotedOldName & "] MODIFY NAME = [" & quotedCurrentName & "];" &
                "ALTER DATABASE  [" & quotedCurrentName & "] SET MULTI_USER WITH ROLLBACK IMMEDIATE;"

                Dim cmd As New SqlClient.SqlCommand(cmdText, conn)
                ' The connection opens only just before the batch runs, and the Using closes it
                ' even if the batch fails.
                conn.Open()
                cmd.ExecuteNonQuery()
            End Using
            eMsg = "WelveTia.doSetCurrentVersion_undoRenameCurrentDatabase.End:currentDBName={0};oldDBName={1}"
            eMsg = String.Format(eMsg, currentDBName, oldDBName)
            Log(eMsg, EventLogEntryType.Information)
        Catch ex As Exception
            ' The log keeps the full batch text and exception, while the FaultException carries
            ' only the message.
            eMsg = "WelveTia.doSetCurrentVersion_undoRenameCurrentDatabase.End:currentDBName={0};oldDBName={1};SmoCmd={2},Exception={3}"
            eMsg = String.Format(eMsg, currentDBName, oldDBName, cmdText, ex.ToString())
            Log(eMsg, EventLogEntryType.Error)
            Throw New FaultException(ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Undo step for the data models: each one that the switch renamed aside takes back its name,
    ''' and the new version's copy that had taken it gets its own back.
    ''' </summary>
    Private Sub doSetCurrentVersion_undoRenameDataModels(normalizedProjectName As String, currentVersion As String, newVersion As String)
        ' When no data models are configured there is nothing to undo.
        If Cfg.DataModels Is Nothing Then Return
        ' Only models with both UpdateDataModel and BackupDataModel set are renamed aside during
        ' the switch, so only these are renamed back.
        For Each dbItem As ObriviaDataModel In Cfg.DataModels.Where(Function(m) m.UpdateDataModel AndAlso m.BackupDataModel)
            Dim oldDBName As String = getOldDatabaseName(normalizedProjectName, currentVersion, dbItem.DacPacName)
            Using conn As New SqlClient.SqlConnection(dbItem.MasterConnectionString)
                ' SMO is used here only to check which database names exist on this model's
                ' server.
                Dim server As New Server(New Microsoft.SqlServer.Management.Common.ServerConnection(conn))
                ' Without a database under the old name, this model has nothing to restore, so it
                ' is skipped.
                If Not server.Databases.Contains(oldDBName) Then Continue For
                ' The live name must be free before the old database can take it. So when
                ' dbItem.dbName is held, it is first renamed to the getNewDatabaseName name, and
                ' oldDBName then becomes dbItem.dbName.
                If server.Databases.Contains(dbItem.dbName) Then
                    doSetCurrentVersion_undoRenameNewDatabase(dbItem.MasterConnectionString, getNewDatabaseName(normalizedProjectName, newVersion, dbItem.DacPacName), dbItem.dbName)
                End If
            End Using
            ' This call runs after the Using has closed the SMO connection and opens its own
            ' connection.
            doSetCurrentVersion_undoRenameCurrentDatabase(dbItem.MasterConnectionString, dbItem.dbName, oldDBName)
        Next
    End Sub


    ''' <summary>
    ''' Gives the new release's database its own name back by renaming currentDBName to newDBName,
    ''' which frees the live name for the database renamed aside.
    ''' </summary>
    Private Sub doSetCurrentVersion_undoRenameNewDatabase(masterConnectionString As String, newDBName As String, currentDBName As String)
        Dim eMsg As String = Nothing
        Dim cmdText As String = ""
        Try
            eMsg = "WelveTia.doSetCurrentVersion_undoRenameNewDatabase.Enter:newDBName={0};currentDBName={1}"
            eMsg = String.Format(eMsg, newDBName, currentDBName)
            Log(eMsg, EventLogEntryType.Information)

            Using conn As New SqlClient.SqlConnection(masterConnectionString)
                Dim quotedCurrentName As String = If(currentDBName, "").Replace("]", "]]")
                Dim quotedNewName As String = If(newDBName, "").Replace("]", "]]")
                ' The same single-user, rename, multi-user batch as
                ' doSetCurrentVersion_undoRenameCurrentDatabase, with the names swapped.
                cmdText = "ALTER DATABASE  [" & quotedCurrentName & "] SET SINGLE_USER WITH ROLLBACK IMMEDIATE;" &
                "ALTER DATABASE [" & quotedCurrentName & "] MODIFY NAME = [" & quotedNewName & "];" &
                "ALTER DATABASE  [" & quotedNewName & "] SET MULTI_USER WITH ROLLBACK IMMEDIATE;"

                Dim cmd As New SqlClient.SqlCommand(cmdText, conn)
                conn.Open()
                cmd.ExecuteNonQuery()
            End Using
            ' On a first install there is no earlier version to keep, so the database is dropped
            ' under its restored new name after the rename.
            If (Cfg.Operation = AutoUpdateOperation.eOperationInstallApplication) Then
                'we are installing this from scratch so we need to delete the database
                doDeleteDatabase(masterConnectionString, newDBName)
            End If
            eMsg = "WelveTia.doSetCurrentVersion_undoRenameNewDatabase.End:newDBName={0};currentDBName={1}"
            eMsg = String.Format(eMsg, newDBName, currentDBName)
            Log(eMsg, EventLogEntryType.Information)
        Catch ex As Exception
            ' As in the sibling undo steps, details are logged and only the message goes back
            ' inside a FaultException.
            eMsg = "WelveTia.doSetCurrentVersion_undoRenameNewDatabase.End:newDBName={0};currentDBName={1};smoCmd={2},Exception={3}"
            eMsg = String.Format(eMsg, newDBName, currentDBName, cmdText, ex.ToString())
            Log(eMsg, EventLogEntryType.Error)
            Throw New FaultException(ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Moves the live release's files back from newCurrentPhysicalPath to currentPhysicalPath. On a
    ''' first install it also deletes newCurrentPhysicalPath.
    ''' </summary>
    Private Sub doSetCurrentVersion_undoCopyCurrentFiles(srvMgr As Microsoft.Web.Administration.ServerManager, siteName As String, appPoolName As String, currentPhysicalPath As String, newCurrentPhysicalPath As String)
        Dim eMsg As String = Nothing
        Try
            eMsg = "WelveTia.doSetCurrentVersion_undoCopyCurrentFiles.Enter:siteName={0};appPoolName={1};currentPhysicalPath={2};newCurrentPhysicalPath={3}"
            eMsg = String.Format(eMsg, siteName, appPoolName, currentPhysicalPath, newCurrentPhysicalPath)
            Log(eMsg, EventLogEntryType.Information)
            Try
                ' When the folder is not there, the move is skipped, so this step can run again
                ' after a partial undo.
                If Directory.Exists(newCurrentPhysicalPath) Then
                    moveDirectoryAbsolute(newCurrentPhysicalPath, currentPhysicalPath)
                End If
            Catch ex As Exception
                Throw ex
            End Try
            ' The delete runs after the move and is reached even when the folder did not exist.
            If (Cfg.Operation = AutoUpdateOperation.eOperationInstallApplication) Then
                'we are installing this from scratch so we need to delete the installation directory copy
                deleteDirectoryAbsolute(newCurrentPhysicalPath)
            End If
            eMsg = "WelveTia.doSetCurrentVersion_undoCopyCurrentFiles.End:siteName={0};appPoolName={1};currentPhysicalPath={2};newCurrentPhysicalPath={3}"
            eMsg = String.Format(eMsg, siteName, appPoolName, currentPhysicalPath, newCurrentPhysicalPath)
            Log(eMsg, EventLogEntryType.Information)

        Catch ex As Exception
            ' Unlike the other undo steps, this one logs nothing on failure; only the message
            ' reaches the caller.
            Throw New FaultException(ex.Message)
        End Try

    End Sub


    ''' <summary>
    ''' The reverse of doSetCurrentVersion_doCopyNewFiles: the new release's files go back from the
    ''' current path to their own folder. When the current path no longer exists, the move is
    ''' skipped.
    ''' </summary>
    Private Sub doSetCurrentVersion_undoCopyNewFiles(srvMgr As Microsoft.Web.Administration.ServerManager, siteName As String, appPoolName As String, currentPhysicalPath As String, newPhysicalPath As String)
        Dim eMsg As String = Nothing
        Try
            eMsg = "WelveTia.doSetCurrentVersion_undoCopyNewFiles.Enter:siteName={0};appPoolName={1};currentPhysicalPath={2};newPhysicalPath={3}"
            eMsg = String.Format(eMsg, siteName, appPoolName, currentPhysicalPath, newPhysicalPath)
            Log(eMsg, EventLogEntryType.Information)
            If Directory.Exists(currentPhysicalPath) Then
                moveDirectoryAbsolute(currentPhysicalPath, newPhysicalPath)
            End If
        Catch ex As Exception
            ' Failures are not logged here; only the message is passed on inside a FaultException.
            Throw New FaultException(ex.Message)
        End Try
    End Sub


    ''' <summary>
    ''' Reverses the path and folder move of the forward step and gives DisableCronJobs back its
    ''' value. Only ConfConnectionString is set back to oldDBName here.
    ''' </summary>
    Private Sub doSetCurrentVersion_undoModifyCurrentConfig(srvMgr As Microsoft.Web.Administration.ServerManager, siteName As String, currentPath As String, newCurrentPath As String, currentPhysicalPath As String, oldDBName As String, disableCronJobs As Object)
        Dim eMsg As String = Nothing
        Try
            eMsg = "WelveTia.doSetCurrentVersion_undoModifyCurrentConfig.Enter:siteName={0};currentPath={1};newCurrentPath={2};currentPhysicalPath={3};oldDBName={4}"
            eMsg = String.Format(eMsg, siteName, currentPath, newCurrentPath, currentPhysicalPath, oldDBName)
            Log(eMsg, EventLogEntryType.Information)

            ' The application is expected under newCurrentPath, where
            ' doSetCurrentVersion_doModifyCurrentConfig left it.
            Dim targetApp As Microsoft.Web.Administration.Application = getSite(srvMgr, siteName).Applications(newCurrentPath)
            targetApp.Path = currentPath
            targetApp.VirtualDirectories.First().PhysicalPath = currentPhysicalPath
            srvMgr.CommitChanges()

            srvMgr = getServerManager(siteName)
            targetApp = getSite(srvMgr, siteName).Applications(currentPath)
            ' The key comparison is case-insensitive under Option Compare Text, and the saved
            ' value is written only where a Value attribute exists.
            For Each element As Microsoft.Web.Administration.ConfigurationElement In targetApp.GetWebConfiguration().GetSection("appSettings").GetCollection()
                Dim key As ConfigurationAttribute = element.GetAttribute("Key")
                If key IsNot Nothing AndAlso key.Value.ToString() = "DisableCronJobs" AndAlso element.GetAttribute("Value") IsNot Nothing Then
                    element.GetAttribute("Value").Value = disableCronJobs
                End If
            Next
            srvMgr.CommitChanges()

            ' A FileNotFoundException from opening the file sends control to the XML fallback,
            ' which rewrites only ConfConnectionString.
            Try
                Dim webconf = getConfigurationWebConfig(targetApp)
                Dim conString As ConnectionStringsSection = webconf.ConnectionStrings
                For Each conStrObj As ConnectionStringSettings In conString.ConnectionStrings
                    If Not conStrObj.Name Is Nothing Then
                        If conStrObj.Name = "ConfConnectionString" Then
                            Dim sqlcStr As SqlConnectionStringBuilder
                            sqlcStr = New SqlConnectionStringBuilder(conStrObj.ConnectionString)
                            sqlcStr.TrustServerCertificate = True
                            sqlcStr.InitialCatalog = oldDBName
                            conStrObj.ConnectionString = sqlcStr.ConnectionString
                            ' Only the first entry named ConfConnectionString is changed.
                            Exit For
                        End If
                    End If
                Next
                ' The data models that the switch renamed take back their own databases.
                For Each conStrObj As ConnectionStringSettings In conString.ConnectionStrings
                    ' Names match case-insensitively, and only models with both flags set are
                    ' restored. Oracle entries are not treated differently here, and
                    ' TrustServerCertificate is left as the string has it.
                    Dim dbItem As ObriviaDataModel = Cfg.DataModels.FirstOrDefault(Function(m) m.Name.ToLower().Equals(conStrObj.Name.ToLower()) AndAlso m.UpdateDataModel AndAlso m.BackupDataModel)
                    If dbItem IsNot Nothing Then
                        Dim sqlcStr As New SqlConnectionStringBuilder(conStrObj.ConnectionString)
                        sqlcStr.InitialCatalog = dbItem.dbName
                        conStrObj.ConnectionString = sqlcStr.ConnectionString
                    End If
                Next
                If Not conString.SectionInformation.IsProtected Then
                    conString.SectionInformation.ProtectSection("RsaProtectedConfigurationProvider")
                End If
                webconf.Save()
            Catch ex_fnfe As FileNotFoundException
                ' Web.config is edited as raw XML under currentPhysicalPath. Data-model entries
                ' are left untouched and the section is not protected.
                Dim xmlDoc As XmlDocument = New XmlDocument()
                Dim fullWebConfigPath As String = Path.Combine(currentPhysicalPath, "Web.config")
                xmlDoc.Load(fullWebConfigPath)
                Dim rootNode As XmlNode = xmlDoc.DocumentElement.Item("connectionStrings")
                For Each conStrObj As XmlElement In rootNode.ChildNodes
                    If conStrObj.HasAttribute("name") Then
                        If conStrObj.Attributes("name").Value = "ConfConnectionString" Then
                            Dim sqlcStr As SqlConnectionStringBuilder
                            sqlcStr = New SqlConnectionStringBuilder(conStrObj.Attributes("connectionString").Value)
                            sqlcStr.TrustServerCertificate = True
                            sqlcStr.InitialCatalog = oldDBName
                            conStrObj.Attributes("connectionString").Value = sqlcStr.ConnectionString
                            Exit For
                        End If
                    End If
                Next
                xmlDoc.Save(fullWebConfigPath)
            End Try


            ' A fresh manager is needed because the one above was committed.
            srvMgr = getServerManager(siteName)
            ' On a first install, any application still registered under newCurrentPath is removed
            ' and the removal committed. On an update the check is skipped.
            If (Cfg.Operation = AutoUpdateOperation.eOperationInstallApplication AndAlso srvMgr.Sites(siteName).Applications(newCurrentPath) IsNot Nothing) Then
                'we installed this from scratch so remove those entries for the new current path
                Dim appToRemove As Microsoft.Web.Administration.Application = srvMgr.Sites(siteName).Applications(newCurrentPath)
                srvMgr.Sites(siteName).Applications.Remove(appToRemove)
                srvMgr.CommitChanges()
                srvMgr = getServerManager(siteName)
            End If
            eMsg = "WelveTia.doSetCurrentVersion_undoModifyCurrentConfig.End:siteName={0};currentPath={1};newCurrentPath={2};currentPhysicalPath={3};oldDBName={4}"
            eMsg = String.Format(eMsg, siteName, currentPath, newCurrentPath, currentPhysicalPath, oldDBName)
            Log(eMsg, EventLogEntryType.Information)
        Catch ex As Exception
            ' The log keeps all the paths and the message; the caller receives only the message in
            ' a FaultException.
            eMsg = "WelveTia.doSetCurrentVersion_undoModifyCurrentConfig.ERROR:siteName={0};currentPath={1};newCurrentPath={2};currentPhysicalPath={3};oldDBName={4};Message={5}"
            eMsg = String.Format(eMsg, siteName, currentPath, newCurrentPath, currentPhysicalPath, oldDBName, ex.Message)
            Log(eMsg, EventLogEntryType.Error)
            Throw New FaultException(ex.Message)
        End Try
    End Sub

#End Region 'doSetCurrentVersion

#End Region 'Private Methods

End Class
