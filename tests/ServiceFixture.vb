Imports System.Data.SqlClient
Imports System.IO
Imports System.ServiceModel
Imports System.Xml.Linq
Imports NuGet.Packaging
Imports NuGet.Versioning
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the program's ObriviaWindowsService, whose OnStart hosts AutoUpdaterService at the
''' address of the tests' App.config, with the SQL Server stand-in, and gives a WCF client for it,
''' a scratch folder, an IIS store and a local package feed.
''' </summary>
Public Class ServiceFixture
    Implements IDisposable

    ''' <summary>
    ''' A fresh GUID per fixture keeps separate runs apart; every other path below is derived from
    ''' Root.
    ''' </summary>
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "welvetias-tests-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Feed As String = Path.Combine(Root, "feed")
    ''' <summary>
    ''' The service is told this XML file's path through the WELVETIAS_IIS_STORE variable set in the
    ''' constructor.
    ''' </summary>
    Public ReadOnly IisStore As String = Path.Combine(Root, "iis.xml")
    ''' <summary>
    ''' OnStart and OnStop are not public, so ServiceControl calls them by reflection.
    ''' </summary>
    Public ReadOnly Service As New ObriviaWindowsService()
    Public ReadOnly Client As IAutoUpdaterService
    ''' <summary>
    ''' Next(1000) returns 0 to 999, so the port lies between 19000 and 19999. Field initializers
    ''' run before the constructor body, so the listener below gets this value.
    ''' </summary>
    Public ReadOnly SqlPort As Integer = 19000 + New Random().Next(1000)
    Public Const Address As String = "http://127.0.0.1:17733/OBRIVIA.WelveTias/AutoUpdaterService"

    Public Sub New()
        ' Creating Feed also creates Root.
        Directory.CreateDirectory(Feed)
        ' The variable is set before OnStart and before any client call.
        Environment.SetEnvironmentVariable("WELVETIAS_IIS_STORE", IisStore)
        Dim listener As New Global.WelveTias.SqlServer.Listener(SqlPort, Path.Combine(Root, "sql"))
        Dim t As New Threading.Thread(AddressOf listener.Run)
        ' As a background thread, the listener does not keep the test process alive after the
        ' tests end.
        t.IsBackground = True
        t.Start()
        ' OnStart takes a string array, so the empty array is wrapped as the single argument for
        ' Invoke.
        ServiceControl("OnStart", New Object() {New String() {}})
        ' Every client call goes over BasicHttpBinding to Address. The channel is created once and
        ' used by all tests.
        Client = New ChannelFactory(Of IAutoUpdaterService)(New BasicHttpBinding(), Address).CreateChannel()
    End Sub

    ''' <summary>Writes a package into the feed; files maps a path in the package to its text.</summary>
    Public Sub AddPackage(id As String, version As String, releaseNotes As String, Optional files As Dictionary(Of String, Object) = Nothing, Optional folder As String = Nothing)
        Dim builder As New PackageBuilder()
        builder.Id = id
        ' NuGetVersion.Parse accepts prerelease labels such as 1.5.0-beta and throws on a
        ' malformed version.
        builder.Version = NuGetVersion.Parse(version)
        builder.Description = id
        builder.Authors.Add("tests")
        builder.ReleaseNotes = releaseNotes
        ' Without files, the package gets content/readme.txt holding the id, so it is never empty.
        If files Is Nothing Then files = New Dictionary(Of String, Object) From {{"content/readme.txt", id}}
        For Each f In files
            ' A string value is stored as UTF-8 text; any other value must be a Byte array, or
            ' CType throws.
            Dim bytes = If(TypeOf f.Value Is String, Text.Encoding.UTF8.GetBytes(CStr(f.Value)), CType(f.Value, Byte()))
            builder.Files.Add(New PhysicalPackageFile(New MemoryStream(bytes)) With {.TargetPath = f.Key})
        Next
        Directory.CreateDirectory(If(folder, Feed))
        ' The file is named id.version.nupkg, for example Shop.1.5.0-beta.nupkg. File.Create
        ' overwrites an existing file of that name.
        Using s = File.Create(Path.Combine(If(folder, Feed), id & "." & version & ".nupkg"))
            builder.Save(s)
        End Using
    End Sub

    ''' <summary>
    ''' An IIS store with "Default Web Site" and the pool ShopPool, holding one application per
    ''' {virtual path, folder name, configuration database, then "Name=database" for each data
    ''' model}, each with its folder and Web.config.
    ''' </summary>
    Public Sub WriteSite(ParamArray apps As String()())
        ' The site's root application, on a folder with no Web.config, as a site has.
        Directory.CreateDirectory(SiteFolder(""))
        ' The root application uses DefaultAppPool and maps "/" to Root\sites.
        Dim site As New XElement("site", New XAttribute("name", "Default Web Site"),
            New XElement("application", New XAttribute("path", "/"), New XAttribute("applicationPool", "DefaultAppPool"),
                New XElement("virtualDirectory", New XAttribute("path", "/"), New XAttribute("physicalPath", SiteFolder("")))))
        ' In each entry, app(0) is the virtual path, app(1) the folder name, app(2) the
        ' configuration database, and any further entries are data models.
        For Each app In apps
            Dim folder = SiteFolder(app(1))
            Directory.CreateDirectory(folder)
            ' index.html holds the folder name, so a test can tell which folder it reads.
            File.WriteAllText(Path.Combine(folder, "index.html"), app(1))
            Dim config As New XElement("configuration",
                New XElement("appSettings", New XElement("add", New XAttribute("key", "DisableCronJobs"), New XAttribute("value", "false"))),
                New XElement("connectionStrings", New XElement("add", New XAttribute("name", "ConfConnectionString"), New XAttribute("connectionString", ConnectionString(app(2))), New XAttribute("providerName", "System.Data.SqlClient"))))
            For Each model In app.Skip(3)
                ' Splitting "Sales=Shop_1_1_0_Sales" on "=" gives the connection name Sales and
                ' the database Shop_1_1_0_Sales. An entry without "=" throws
                ' IndexOutOfRangeException.
                config.Element("connectionStrings").Add(New XElement("add", New XAttribute("name", model.Split("="c)(0)), New XAttribute("connectionString", ConnectionString(model.Split("="c)(1))), New XAttribute("providerName", "System.Data.SqlClient")))
            Next
            config.Save(Path.Combine(folder, "Web.config"))
            site.Add(New XElement("application", New XAttribute("path", app(0)), New XAttribute("applicationPool", "ShopPool"),
                                  New XElement("virtualDirectory", New XAttribute("path", "/"), New XAttribute("physicalPath", folder))))
        Next
        Dim iis As New XElement("iis", site, New XElement("applicationPool", New XAttribute("name", "ShopPool"), New XAttribute("state", "Started")),
                                New XElement("applicationPool", New XAttribute("name", "DefaultAppPool"), New XAttribute("state", "Started")))
        ' The store is replaced whole, so each call drops the applications of the previous call,
        ' while their folders stay on disk.
        iis.Save(IisStore)
    End Sub

    Public Function SiteFolder(name As String) As String
        Return Path.Combine(Root, "sites", name)
    End Function

    Public Function ConnectionString(database As String) As String
        ' The connection targets the test SQL listener on SqlPort, with the database as Initial
        ' Catalog.
        Return "Data Source=127.0.0.1," & SqlPort & ";Initial Catalog=" & database & ";User ID=sa;Password=x"
    End Function

    ''' <summary>Runs T-SQL on the SQL Server stand-in, with values as @p0, @p1...</summary>
    Public Function Sql(text As String, ParamArray values As Object()) As DataTable
        ' The connection always opens on master, so callers qualify other objects as
        ' [db].dbo.table.
        Using conn As New SqlConnection(ConnectionString("master"))
            conn.Open()
            Dim cmd As New SqlCommand(text, conn)
            For i = 0 To values.Length - 1
                ' The values bind to @p0, @p1 and so on in order, and AddWithValue takes each type
                ' from the value.
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Dim table As New DataTable()
            ' Statements that return no rows, such as CREATE or DROP, yield an empty table.
            table.Load(cmd.ExecuteReader())
            Return table
        End Using
    End Function

    ''' <summary>
    ''' A dacpac whose model declares the table [dbo].[table] with the given {name, type} int or
    ''' nvarchar columns, and postdeploy.sql when given.
    ''' </summary>
    Public Shared Function Dacpac(table As String, columns As String()(), Optional postDeploy As String = Nothing) As Byte()
        ' This is the DAC serialization namespace that model.xml is written in.
        Dim ns As XNamespace = "http://schemas.microsoft.com/sqlserver/dac/Serialization/2012/02"
        Dim entries As New List(Of XElement)
        For Each c In columns
            ' The column type is referenced by name, for example [int] or [nvarchar].
            Dim type As New XElement(ns + "Relationship", New XAttribute("Name", "Type"), New XElement(ns + "Entry", New XElement(ns + "References", New XAttribute("Name", "[" & c(1) & "]"))))
            Dim specifier As New XElement(ns + "Relationship", New XAttribute("Name", "TypeSpecifier"), New XElement(ns + "Entry", New XElement(ns + "Element", New XAttribute("Type", "SqlTypeSpecifier"), type)))
            ' A column Id on table Orders becomes the element [dbo].[Orders].[Id].
            entries.Add(New XElement(ns + "Entry", New XElement(ns + "Element", New XAttribute("Type", "SqlSimpleColumn"), New XAttribute("Name", "[dbo].[" & table & "].[" & c(0) & "]"), specifier)))
        Next
        Dim model As New XElement(ns + "DataSchemaModel", New XElement(ns + "Model",
            New XElement(ns + "Element", New XAttribute("Type", "SqlTable"), New XAttribute("Name", "[dbo].[" & table & "]"),
                New XElement(ns + "Relationship", New XAttribute("Name", "Columns"), entries))))
        Using ms As New MemoryStream()
            ' Disposing the ZipArchive writes the archive's closing directory, which is why
            ' ms.ToArray is only read after this Using ends.
            Using zip As New IO.Compression.ZipArchive(ms, IO.Compression.ZipArchiveMode.Create)
                Using w As New StreamWriter(zip.CreateEntry("model.xml").Open())
                    w.Write(model.ToString())
                End Using
                ' postdeploy.sql is only added when a script is passed; otherwise the archive
                ' holds model.xml alone.
                If postDeploy IsNot Nothing Then
                    Using w As New StreamWriter(zip.CreateEntry("postdeploy.sql").Open())
                        w.Write(postDeploy)
                    End Using
                End If
            End Using
            Return ms.ToArray()
        End Using
    End Function

    ''' <summary>Follows the running operation until it ends, as the caller does.</summary>
    Public Function WaitForOperation() As AutoUpdaterUpdateInfo
        ' After 60 seconds the last progress is returned even if it is still working, so a stuck
        ' operation fails its assertion instead of hanging the run.
        Dim deadline = DateTime.Now.AddSeconds(60)
        Do
            Dim info = Client.checkUpdateProgress()
            ' Any state other than eStateWorking ends the wait, including
            ' eStateWaitingForResponse.
            If info.State <> AutoUpdaterState.eStateWorking OrElse DateTime.Now > deadline Then Return info
            Threading.Thread.Sleep(100)
        Loop
    End Function

    Public Function Columns(database As String, table As String) As List(Of String)
        ' The table name is bound as @p0; the database name is concatenated inside brackets.
        Return Sql("SELECT COLUMN_NAME FROM [" & database & "].INFORMATION_SCHEMA.COLUMNS WHERE TABLE_NAME = @p0", table).Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(0))).ToList()
    End Function

    ''' <summary>
    ''' Shop 1.2.0 at /Shop with its data model Sales (Active, UpdateDataModel, BackupDataModel), and
    ''' a feed holding Shop 1.4.0 whose Sales.dacpac adds the column Total.
    ''' </summary>
    Public Sub WriteShopWithSales()
        DropDatabases()
        ' The entry maps the Sales connection to the database Sales, which is created below.
        WriteSite({"/Shop", "Shop", "Shop", "Sales=Sales"})
        CreateConfigurationDatabase("Shop", {"Sales", True, True, True, "Sales"})
        Sql("CREATE DATABASE Sales")
        ' Orders starts with Id only, so the 1.4.0 dacpac differs from it by the column Total.
        Sql("CREATE TABLE Sales.dbo.Orders (Id INT NOT NULL)")
        ' This package carries only index.html and Sales.dacpac, and it overwrites any
        ' Shop.1.4.0.nupkg already in the feed.
        AddPackage("Shop", "1.4.0", "1.4.0 notes", New Dictionary(Of String, Object) From {
            {"content/index.html", "Shop 1.4.0"},
            {"content/sql/Sales.dacpac", Dacpac("Orders", {New String() {"Id", "int"}, New String() {"Total", "nvarchar"}})}})
    End Sub

    Public Sub DropDatabases()
        ' Databases builds its list before the loop, so dropping inside the loop does not disturb
        ' the enumeration. Only master survives.
        For Each name In Databases().Where(Function(n) n <> "master")
            Sql("DROP DATABASE [" & name & "]")
        Next
    End Sub

    Public Function Databases() As List(Of String)
        ' master is included in the names.
        Return Sql("SELECT name FROM sys.databases").Rows.Cast(Of DataRow)().Select(Function(r) CStr(r(0))).ToList()
    End Function

    ''' <summary>A configuration database holding DbConnectionStrings, one row per {id, active, update, backup, dacpac}.</summary>
    Public Sub CreateConfigurationDatabase(name As String, ParamArray models As Object()())
        Sql("CREATE DATABASE [" & name & "]")
        ' IncludeCompositeObjects is always set to 1 by the insert below.
        Sql("CREATE TABLE [" & name & "].dbo.DbConnectionStrings (ConnStringId NVARCHAR(50) NOT NULL, Active BIT NOT NULL, UpdateDataModel BIT NOT NULL, BackupDataModel BIT NOT NULL, IncludeCompositeObjects BIT NOT NULL, DacPacName NVARCHAR(100) NULL)")
        For Each m In models
            ' Each row array is passed as the values, so it needs at least five items: id, active,
            ' update, backup and dacpac name map to @p0 to @p4.
            Sql("INSERT INTO [" & name & "].dbo.DbConnectionStrings VALUES (@p0, @p1, @p2, @p3, 1, @p4)", m)
        Next
    End Sub

    ''' <summary>Calls OnStart or OnStop, as the service control manager does.</summary>
    Public Sub ServiceControl(method As String, ParamArray args As Object())
        ' A wrong method name makes GetMethod return Nothing, and the Invoke then throws.
        GetType(ObriviaWindowsService).GetMethod(method, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(Service, args)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' OnStop takes no arguments, so the ParamArray passes an empty array.
        ServiceControl("OnStop")
        Try
            ' Errors while deleting Root are ignored, so a file still in use cannot fail disposal.
            Directory.Delete(Root, True)
        Catch
        End Try
    End Sub
End Class

''' <summary>
''' This ties the name "service" to a single ServiceFixture for all classes in the collection.
''' Together with the assembly attribute that disables parallelization, tests run one at a time over
''' the shared service, feed and store.
''' </summary>
<CollectionDefinition("service")>
Public Class ServiceCollection
    Implements ICollectionFixture(Of ServiceFixture)
End Class
