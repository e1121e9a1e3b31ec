' Stand-in for SQL Server Management Objects (Microsoft.SqlServer.Management.Smo and .Common),
' which can't be used here: the members the program calls. Each does its work by sending plain
' T-SQL over the SqlConnection it is given (BACKUP, RESTORE, DROP DATABASE, MODIFY FILE, the list
' of databases and of a database's files, the default paths); PercentComplete follows the
' "N percent processed." messages of BACKUP and RESTORE.
Option Strict On
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports System.Linq
Imports System.Text.RegularExpressions

Namespace Microsoft.SqlServer.Management.Common

    Public Class ServerConnection
        Public ReadOnly Property SqlConnectionObject As SqlConnection

        Public Sub New(sqlConnection As SqlConnection)
            SqlConnectionObject = sqlConnection
        End Sub
    End Class

End Namespace

Namespace Microsoft.SqlServer.Management.Smo

    Public Enum BackupActionType
        Database = 0
        Files = 1
        Log = 2
    End Enum

    Public Enum DeviceType
        LogicalDevice = 0
        Tape = 1
        File = 2
        Pipe = 3
        VirtualDevice = 4
        Url = 5
    End Enum

    Public Enum BackupTruncateLogType
        TruncateOnly = 0
        NoTruncate = 1
        Truncate = 2
    End Enum

    Public Class PercentCompleteEventArgs
        Inherits EventArgs
        Public ReadOnly Property Percent As Integer

        Public Sub New(percent As Integer)
            Me.Percent = percent
        End Sub
    End Class

    Public Delegate Sub PercentCompleteEventHandler(sender As Object, e As PercentCompleteEventArgs)

    Public Class Server
        Friend ReadOnly Connection As SqlConnection

        Public Sub New(serverConnection As Microsoft.SqlServer.Management.Common.ServerConnection)
            Connection = serverConnection.SqlConnectionObject
            Databases = New DatabaseCollection(Me)
        End Sub

        Public ReadOnly Property Databases As DatabaseCollection

        ''' <summary>The folder for new data files, with its trailing separator.</summary>
        Public ReadOnly Property DefaultFile As String
            Get
                Return CStr(Query("SELECT SERVERPROPERTY('InstanceDefaultDataPath')")(0)(0))
            End Get
        End Property

        Public ReadOnly Property BackupDirectory As String
            Get
                Return CStr(Query("SELECT SERVERPROPERTY('InstanceDefaultBackupPath')")(0)(0))
            End Get
        End Property

        ''' <summary>Ends the database's connections and drops it.</summary>
        Public Sub KillDatabase(database As String)
            Execute("ALTER DATABASE " & Quote(database) & " SET SINGLE_USER WITH ROLLBACK IMMEDIATE;DROP DATABASE " & Quote(database) & ";", Nothing)
        End Sub

        Friend Shared Function Quote(name As String) As String
            Return "[" & name.Replace("]", "]]") & "]"
        End Function

        Friend Function Query(sql As String) As List(Of Object())
            Dim rows As New List(Of Object())
            Using reader = Command(sql, Nothing).ExecuteReader()
                While reader.Read()
                    Dim values(reader.FieldCount - 1) As Object
                    reader.GetValues(values)
                    rows.Add(values)
                End While
            End Using
            Return rows
        End Function

        Friend Sub Execute(sql As String, parameters As Dictionary(Of String, String))
            Command(sql, parameters).ExecuteNonQuery()
        End Sub

        Private Function Command(sql As String, parameters As Dictionary(Of String, String)) As SqlCommand
            If Connection.State <> Data.ConnectionState.Open Then Connection.Open()
            Dim cmd As New SqlCommand(sql, Connection)
            cmd.CommandTimeout = 0
            If parameters IsNot Nothing Then
                For Each p In parameters
                    cmd.Parameters.AddWithValue(p.Key, p.Value)
                Next
            End If
            Return cmd
        End Function
    End Class

    Public Class DatabaseCollection
        Private ReadOnly Server As Server
        Private Names As List(Of String)

        Friend Sub New(server As Server)
            Me.Server = server
        End Sub

        ''' <summary>Nothing when the server has no database of that name.</summary>
        Default Public ReadOnly Property Item(name As String) As Database
            Get
                Return If(Contains(name), New Database(Server, name), Nothing)
            End Get
        End Property

        Public Function Contains(name As String) As Boolean
            If Names Is Nothing Then Refresh()
            Return Names.Contains(name, StringComparer.OrdinalIgnoreCase)
        End Function

        Public Sub Refresh()
            Names = Server.Query("SELECT name FROM sys.databases").Select(Function(r) CStr(r(0))).ToList()
        End Sub
    End Class

    Public Class Database
        Private ReadOnly Server As Server
        Public ReadOnly Property Name As String

        Friend Sub New(server As Server, name As String)
            Me.Server = server
            Me.Name = name
        End Sub

        Private Function Files(type As String) As List(Of DatabaseFile)
            Return Server.Query("SELECT name, type_desc FROM " & Server.Quote(Name) & ".sys.database_files").
                Where(Function(r) CStr(r(1)) = type).Select(Function(r) New DatabaseFile(Server, Name, CStr(r(0)))).ToList()
        End Function

        Public ReadOnly Property FileGroups As List(Of FileGroup)
            Get
                ' Every ROWS file of the database goes into one FileGroup here, whereas SMO gives
                ' one FileGroup per filegroup of the database. Each read of this property runs the
                ' query again.
                Return New List(Of FileGroup) From {New FileGroup(Files("ROWS"))}
            End Get
        End Property

        Public ReadOnly Property LogFiles As List(Of DatabaseFile)
            Get
                Return Files("LOG")
            End Get
        End Property
    End Class

    Public Class FileGroup
        Public ReadOnly Property Files As List(Of DatabaseFile)

        Friend Sub New(files As List(Of DatabaseFile))
            Me.Files = files
        End Sub
    End Class

    Public Class DatabaseFile
        Private ReadOnly Server As Server
        Private ReadOnly DatabaseName As String
        Public ReadOnly Property Name As String

        Friend Sub New(server As Server, databaseName As String, name As String)
            Me.Server = server
            Me.DatabaseName = databaseName
            Me.Name = name
        End Sub

        ''' <summary>Gives the file a new logical name.</summary>
        Public Sub Rename(newName As String)
            Server.Execute("ALTER DATABASE " & Server.Quote(DatabaseName) & " MODIFY FILE (NAME = " & Server.Quote(Name) & ", NEWNAME = " & Server.Quote(newName) & ")", Nothing)
        End Sub
    End Class

    Public Class BackupDeviceItem
        Public ReadOnly Property Name As String
        Public ReadOnly Property DeviceType As DeviceType

        Public Sub New(name As String, deviceType As DeviceType)
            Me.Name = name
            Me.DeviceType = deviceType
        End Sub
    End Class

    Public Class RelocateFile
        Public Property LogicalFileName As String
        Public Property PhysicalFileName As String
    End Class

    Public MustInherit Class BackupRestoreBase
        Public Property Database As String
        Public ReadOnly Property Devices As New List(Of BackupDeviceItem)
        Public Event PercentComplete As PercentCompleteEventHandler

        ''' <summary>The devices as "DISK = @device0, ...", with their names as parameters.</summary>
        Protected Function DeviceList(parameters As Dictionary(Of String, String)) As String
            ' Every device is written as DISK = whatever its DeviceType, where SMO sends TAPE = or
            ' URL = for those types.
            Return String.Join(", ", Devices.Select(Function(d, i)
                                                        parameters("@device" & i) = d.Name
                                                        Return "DISK = @device" & i
                                                    End Function))
        End Function

        ''' <summary>Runs the statement, raising PercentComplete for each "N percent processed." message.</summary>
        Protected Sub Run(srv As Server, sql As String, parameters As Dictionary(Of String, String))
            Dim handler As SqlInfoMessageEventHandler =
                Sub(sender, e)
                    For Each err As SqlError In e.Errors
                        Dim m = Regex.Match(err.Message, "^(\d+) percent processed")
                        If m.Success Then RaiseEvent PercentComplete(Me, New PercentCompleteEventArgs(Integer.Parse(m.Groups(1).Value)))
                    Next
                End Sub
            AddHandler srv.Connection.InfoMessage, handler
            Try
                srv.Execute(sql, parameters)
            Finally
                RemoveHandler srv.Connection.InfoMessage, handler
            End Try
        End Sub
    End Class

    Public Class Backup
        Inherits BackupRestoreBase
        Public Property Action As BackupActionType
        Public Property BackupSetDescription As String
        Public Property BackupSetName As String
        Public Property Incremental As Boolean
        Public Property LogTruncation As BackupTruncateLogType

        Private Function Statement(parameters As Dictionary(Of String, String)) As String
            parameters("@name") = BackupSetName
            parameters("@description") = BackupSetDescription
            ' Action and LogTruncation are never read, so a Log action still sends BACKUP
            ' DATABASE, where SMO sends BACKUP LOG.
            Return "BACKUP DATABASE " & Server.Quote(Database) & " TO " & DeviceList(parameters) &
                " WITH NAME = @name, DESCRIPTION = @description" & If(Incremental, ", DIFFERENTIAL", "") & ", STATS = 10"
        End Function

        ''' <summary>The BACKUP statement that SqlBackup sends.</summary>
        Public Function Script(srv As Server) As String
            ' The srv argument is ignored. The text keeps the @name, @description and @deviceN
            ' placeholders, where SMO's script holds the literal values.
            Return Statement(New Dictionary(Of String, String))
        End Function

        Public Sub SqlBackup(srv As Server)
            Dim parameters As New Dictionary(Of String, String)
            Run(srv, Statement(parameters), parameters)
        End Sub
    End Class

    Public Class Restore
        Inherits BackupRestoreBase
        Public ReadOnly Property RelocateFiles As New List(Of RelocateFile)
        Public Property NoRecovery As Boolean
        Public Property ReplaceDatabase As Boolean

        Public Sub SqlRestore(srv As Server)
            Dim parameters As New Dictionary(Of String, String)
            Dim options As New List(Of String)
            For i = 0 To RelocateFiles.Count - 1
                parameters("@logical" & i) = RelocateFiles(i).LogicalFileName
                parameters("@physical" & i) = RelocateFiles(i).PhysicalFileName
                options.Add("MOVE @logical" & i & " TO @physical" & i)
            Next
            If ReplaceDatabase Then options.Add("REPLACE")
            options.Add(If(NoRecovery, "NORECOVERY", "RECOVERY"))
            options.Add("STATS = 10")
            Run(srv, "RESTORE DATABASE " & Server.Quote(Database) & " FROM " & DeviceList(parameters) & " WITH " & String.Join(", ", options), parameters)
        End Sub
    End Class

End Namespace
