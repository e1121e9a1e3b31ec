' Stand-in for DacFx (Microsoft.SqlServer.Dac), whose DacServices needs a live SQL Server: the
' members the program calls. A dacpac is a zip; its model.xml declares tables (SqlTable) and
' their columns (SqlSimpleColumn with a type and IsNullable), and it may hold postdeploy.sql.
' Deploy sends plain T-SQL over a connection to the server's master database: CREATE DATABASE
' when the target is missing, CREATE TABLE for a table it lacks, ALTER TABLE ADD for a column it
' lacks, then postdeploy.sql. ProgressChanged and Message are raised as the work goes.
Option Strict On
Imports System.Collections.Generic
Imports System.Data.SqlClient
Imports System.IO
Imports System.IO.Compression
Imports System.Linq
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml.Linq

Namespace Microsoft.SqlServer.Dac

    Public Enum DacSchemaModelStorageType
        File = 0
        Memory = 1
    End Enum

    Public Enum DacMessageType
        Message = 0
        Warning = 1
        [Error] = 2
    End Enum

    Public Class DacMessage
        Public ReadOnly Property MessageType As DacMessageType
        Public ReadOnly Property Message As String

        Public Sub New(messageType As DacMessageType, message As String)
            Me.MessageType = messageType
            Me.Message = message
        End Sub
    End Class

    Public Class DacMessageEventArgs
        Inherits EventArgs
        Public ReadOnly Property Message As DacMessage

        Public Sub New(message As DacMessage)
            Me.Message = message
        End Sub
    End Class

    Public Class DacProgressEventArgs
        Inherits EventArgs
        Public ReadOnly Property Message As String

        Public Sub New(message As String)
            Me.Message = message
        End Sub
    End Class

    Public Class DacDeployOptions
        Public Property CreateNewDatabase As Boolean
        Public Property VerifyDeployment As Boolean
        Public Property DropDmlTriggersNotInSource As Boolean
        ''' <summary>
        ''' BlockOnPossibleDataLoss starts as False here, as every option in this class does; in
        ''' DacFx it defaults to True, which blocks a deployment that could lose data.
        ''' </summary>
        Public Property BlockOnPossibleDataLoss As Boolean
        Public Property IncludeCompositeObjects As Boolean
        Public Property GenerateSmartDefaults As Boolean
        Public Property AdditionalDeploymentContributors As String
        Public Property AdditionalDeploymentContributorArguments As String
    End Class

    Public Class DacColumn
        Public Name As String
        Public SqlType As String
        Public IsNullable As Boolean = True
    End Class

    Public Class DacTable
        Public Schema As String
        Public Name As String
        Public ReadOnly Columns As New List(Of DacColumn)
    End Class

    Public Class DacPackage
        Public ReadOnly Property Tables As New List(Of DacTable)
        Public Property PostDeploymentScript As String

        ''' <summary>
        ''' The modelStorageType argument is ignored. Only tables and their simple columns are read
        ''' from model.xml, so views, keys, procedures and the other objects that DacFx loads from
        ''' the model play no part in the deployment.
        ''' </summary>
        Public Shared Function Load(fileName As String, modelStorageType As DacSchemaModelStorageType) As DacPackage
            Dim package As New DacPackage()
            Using zip = ZipFile.OpenRead(fileName)
                Dim model = zip.GetEntry("model.xml")
                If model Is Nothing Then Throw New InvalidDataException("The dacpac " & fileName & " holds no model.xml.")
                Using s = model.Open()
                    Dim doc = XDocument.Load(s)
                    For Each t In doc.Descendants().Where(Function(e) e.Name.LocalName = "Element" AndAlso CStr(e.Attribute("Type")) = "SqlTable")
                        Dim parts = NameParts(CStr(t.Attribute("Name")))
                        Dim table As New DacTable With {.Schema = If(parts.Count > 1, parts(0), "dbo"), .Name = parts.Last()}
                        For Each c In t.Descendants().Where(Function(e) e.Name.LocalName = "Element" AndAlso CStr(e.Attribute("Type")) = "SqlSimpleColumn")
                            table.Columns.Add(New DacColumn With {
                                .Name = NameParts(CStr(c.Attribute("Name"))).Last(),
                                .SqlType = ColumnType(c),
                                .IsNullable = PropertyValue(c, "IsNullable") <> "False"})
                        Next
                        package.Tables.Add(table)
                    Next
                End Using
                Dim post = zip.GetEntry("postdeploy.sql")
                If post IsNot Nothing Then
                    Using r As New StreamReader(post.Open(), Encoding.UTF8)
                        package.PostDeploymentScript = r.ReadToEnd()
                    End Using
                End If
            End Using
            Return package
        End Function

        Private Shared Function NameParts(name As String) As List(Of String)
            Return Regex.Matches(name, "\[((?:[^\]]|\]\])*)\]").Cast(Of Match)().Select(Function(m) m.Groups(1).Value.Replace("]]", "]")).ToList()
        End Function

        Private Shared Function PropertyValue(element As XElement, name As String) As String
            Dim p = element.Elements().FirstOrDefault(Function(e) e.Name.LocalName = "Property" AndAlso CStr(e.Attribute("Name")) = name)
            Return If(p Is Nothing, Nothing, CStr(p.Attribute("Value")))
        End Function

        ''' <summary>"nvarchar(50)", "nvarchar(max)" or "bit", from the column's TypeSpecifier.</summary>
        Private Shared Function ColumnType(column As XElement) As String
            Dim spec = column.Descendants().FirstOrDefault(Function(e) e.Name.LocalName = "Element" AndAlso CStr(e.Attribute("Type")) = "SqlTypeSpecifier")
            If spec Is Nothing Then Return "nvarchar(max)"
            Dim reference = spec.Descendants().FirstOrDefault(Function(e) e.Name.LocalName = "References")
            Dim type = If(reference Is Nothing, "nvarchar", NameParts(CStr(reference.Attribute("Name"))).Last())
            If PropertyValue(spec, "IsMax") = "True" Then Return type & "(max)"
            Dim length = PropertyValue(spec, "Length")
            Return If(length Is Nothing, type, type & "(" & length & ")")
        End Function
    End Class

    Public Class DacServices
        Public Event ProgressChanged As EventHandler(Of DacProgressEventArgs)
        Public Event Message As EventHandler(Of DacMessageEventArgs)
        Private ReadOnly MasterConnectionString As String

        Public Sub New(connectionString As String)
            Dim b As New SqlConnectionStringBuilder(connectionString)
            b.InitialCatalog = "master"
            MasterConnectionString = b.ConnectionString
        End Sub

        Private Shared Function Quote(name As String) As String
            Return "[" & name.Replace("]", "]]") & "]"
        End Function

        Private Shared Function Rows(conn As SqlConnection, sql As String) As List(Of String())
            Dim result As New List(Of String())
            Using reader = New SqlCommand(sql, conn).ExecuteReader()
                While reader.Read()
                    result.Add(Enumerable.Range(0, reader.FieldCount).Select(Function(i) reader(i).ToString()).ToArray())
                End While
            End Using
            Return result
        End Function

        ''' <summary>The batches, separated by GO lines, that bring targetDatabaseName to the package's model.</summary>
        Public Function GenerateDeployScript(package As DacPackage, targetDatabaseName As String, options As DacDeployOptions) As String
            Using conn As New SqlConnection(MasterConnectionString)
                conn.Open()
                Return Script(conn, package, targetDatabaseName, options)
            End Using
        End Function

        ''' <summary>
        ''' GenerateSmartDefaults is the only option read here; DacFx also acts on the others, such
        ''' as BlockOnPossibleDataLoss. For a table the target already has, only the missing columns
        ''' are added. A column whose type or nullability differs is left as it is, while DacFx
        ''' alters it to match the model.
        ''' </summary>
        Private Shared Function Script(conn As SqlConnection, package As DacPackage, targetDatabaseName As String, options As DacDeployOptions) As String
            Dim sb As New StringBuilder()
            Dim exists = Rows(conn, "SELECT name FROM sys.databases").Any(Function(r) r(0).Equals(targetDatabaseName, StringComparison.OrdinalIgnoreCase))
            Dim columns As New List(Of String())
            If exists Then
                columns = Rows(conn, "SELECT TABLE_SCHEMA, TABLE_NAME, COLUMN_NAME FROM " & Quote(targetDatabaseName) & ".INFORMATION_SCHEMA.COLUMNS")
            Else
                sb.AppendLine("CREATE DATABASE " & Quote(targetDatabaseName)).AppendLine("GO")
            End If
            sb.AppendLine("USE " & Quote(targetDatabaseName)).AppendLine("GO")
            For Each t In package.Tables
                Dim tableName = Quote(t.Schema) & "." & Quote(t.Name)
                Dim existing = columns.Where(Function(c) c(0).Equals(t.Schema, StringComparison.OrdinalIgnoreCase) AndAlso c(1).Equals(t.Name, StringComparison.OrdinalIgnoreCase)).Select(Function(c) c(2)).ToList()
                If existing.Count = 0 Then
                    sb.AppendLine("CREATE TABLE " & tableName & " (" & String.Join(", ", t.Columns.Select(Function(c) Quote(c.Name) & " " & c.SqlType & If(c.IsNullable, " NULL", " NOT NULL"))) & ")")
                Else
                    For Each c In t.Columns.Where(Function(x) Not existing.Contains(x.Name, StringComparer.OrdinalIgnoreCase))
                        Dim smartDefault = If(c.IsNullable OrElse Not options.GenerateSmartDefaults, "", If(c.SqlType.StartsWith("bit") OrElse c.SqlType.Contains("int"), " DEFAULT 0", " DEFAULT ''"))
                        sb.AppendLine("ALTER TABLE " & tableName & " ADD " & Quote(c.Name) & " " & c.SqlType & If(c.IsNullable, " NULL", " NOT NULL") & smartDefault)
                    Next
                End If
            Next
            sb.AppendLine("GO")
            If package.PostDeploymentScript IsNot Nothing Then sb.AppendLine(package.PostDeploymentScript).AppendLine("GO")
            Return sb.ToString()
        End Function

        ''' <summary>
        ''' The upgradeExisting argument is ignored, so an existing database is always updated.
        ''' DacFx refuses to deploy to an existing database when upgradeExisting is False.
        ''' </summary>
        Public Sub Deploy(package As DacPackage, targetDatabaseName As String, upgradeExisting As Boolean, options As DacDeployOptions)
            Using conn As New SqlConnection(MasterConnectionString)
                conn.Open()
                RaiseEvent ProgressChanged(Me, New DacProgressEventArgs("Initializing deployment to " & targetDatabaseName))
                Dim batches = Regex.Split(Script(conn, package, targetDatabaseName, options), "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase).Where(Function(b) b.Trim() <> "").ToList()
                For i = 0 To batches.Count - 1
                    RaiseEvent ProgressChanged(Me, New DacProgressEventArgs("Deploying " & targetDatabaseName & " (" & (i + 1) & "/" & batches.Count & ")"))
                    RaiseEvent Message(Me, New DacMessageEventArgs(New DacMessage(DacMessageType.Message, batches(i).Trim())))
                    Dim cmd As New SqlCommand(batches(i), conn)
                    cmd.ExecuteNonQuery()
                Next
                RaiseEvent ProgressChanged(Me, New DacProgressEventArgs("Deployment to " & targetDatabaseName & " complete"))
            End Using
        End Sub
    End Class

End Namespace
