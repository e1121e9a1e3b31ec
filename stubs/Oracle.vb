' Stand-in for Oracle.ManagedDataAccess.Client's OracleConnectionStringBuilder (the Oracle client
' is not to be had here): the keywords the program reads from an Oracle connection string.
Option Strict On
Imports System.Data.Common

Namespace Oracle.ManagedDataAccess.Client

    Public Class OracleConnectionStringBuilder
        Inherits DbConnectionStringBuilder

        Public Sub New(connectionString As String)
            Me.ConnectionString = connectionString
        End Sub

        Public ReadOnly Property DataSource As String
            Get
                Return Read("Data Source")
            End Get
        End Property

        Public ReadOnly Property UserID As String
            Get
                Return Read("User Id")
            End Get
        End Property

        Public ReadOnly Property Password As String
            Get
                Return Read("Password")
            End Get
        End Property

        Private Function Read(keyword As String) As String
            Dim value As Object = Nothing
            Return If(TryGetValue(keyword, value), CStr(value), "")
        End Function
    End Class

End Namespace
