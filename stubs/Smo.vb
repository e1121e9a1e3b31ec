' Stand-in for SQL Server Management Objects (Microsoft.SqlServer.Management.Smo and .Common),
' which can't be used here: the members the program calls.
Option Strict On
Imports System.Collections.Generic
Imports System.Data.SqlClient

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
        Public Sub New(serverConnection As Microsoft.SqlServer.Management.Common.ServerConnection)
            Throw New NotImplementedException()
        End Sub

        Public ReadOnly Property Databases As DatabaseCollection
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property DefaultFile As String
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public ReadOnly Property BackupDirectory As String
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public Sub KillDatabase(database As String)
            Throw New NotImplementedException()
        End Sub
    End Class

    Public Class DatabaseCollection
        Default Public ReadOnly Property Item(name As String) As Database
            Get
                Throw New NotImplementedException()
            End Get
        End Property

        Public Function Contains(name As String) As Boolean
            Throw New NotImplementedException()
        End Function

        Public Sub Refresh()
            Throw New NotImplementedException()
        End Sub
    End Class

    Public Class Database
        Public ReadOnly Property FileGroups As List(Of FileGroup)
        Public ReadOnly Property LogFiles As List(Of DatabaseFile)
    End Class

    Public Class FileGroup
        Public ReadOnly Property Files As List(Of DatabaseFile)
    End Class

    Public Class DatabaseFile
        Public ReadOnly Property Name As String

        Public Sub Rename(newName As String)
            Throw New NotImplementedException()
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

        Protected Sub OnPercentComplete(percent As Integer)
            RaiseEvent PercentComplete(Me, New PercentCompleteEventArgs(percent))
        End Sub
    End Class

    Public Class Backup
        Inherits BackupRestoreBase
        Public Property Action As BackupActionType
        Public Property BackupSetDescription As String
        Public Property BackupSetName As String
        Public Property Incremental As Boolean
        Public Property LogTruncation As BackupTruncateLogType

        Public Function Script(srv As Server) As String
            Throw New NotImplementedException()
        End Function

        Public Sub SqlBackup(srv As Server)
            Throw New NotImplementedException()
        End Sub
    End Class

    Public Class Restore
        Inherits BackupRestoreBase
        Public ReadOnly Property RelocateFiles As New List(Of RelocateFile)
        Public Property NoRecovery As Boolean
        Public Property ReplaceDatabase As Boolean

        Public Sub SqlRestore(srv As Server)
            Throw New NotImplementedException()
        End Sub
    End Class

End Namespace
