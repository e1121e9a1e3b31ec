' Holds the settings for one application database and derives two values from its connection
' string: the database name and a connection to the server's master database.
Option Compare Text

Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports System.Xml.Serialization
Imports Microsoft.SqlServer.Dac
Imports Microsoft.SqlServer.Server

Public Class ObriviaDataModel
    Public Name As String
    Public ConnectionString As String
    Public UpdateDataModel As Boolean = False
    Public BackupDataModel As Boolean = True
    Public IncludeCompositeObjects As Boolean = True
    Public DacPacName As String

    Private _dbName As String = ""

    Public ReadOnly Property dbName As String
        Get
            ' The name is read once from Initial Catalog and cached; an empty catalog is read
            ' again on each access.
            If _dbName = "" Then
                Dim sqlb As New SqlConnectionStringBuilder(ConnectionString)
                _dbName = sqlb.InitialCatalog
            End If
            Return _dbName
        End Get

    End Property

    Public ReadOnly Property MasterConnectionString As String
        Get
            Dim sqlb As New SqlConnectionStringBuilder(ConnectionString)
            ' Keeps the same server and credentials but points at master, where statements about
            ' the target database itself can run.
            sqlb.InitialCatalog = "master"
            Return sqlb.ConnectionString
        End Get
    End Property
End Class
