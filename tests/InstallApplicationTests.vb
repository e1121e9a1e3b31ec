Imports System.IO
Imports System.Xml.Linq
Imports Xunit

''' <summary>
''' An empty "Default Web Site" and a feed holding Shop 1.2.0 (site files, Shop.dacpac for the
''' configuration database, listing an active Sales model, and Sales.dacpac) and Shop 1.4.0.
''' </summary>
<Collection("service")>
Public Class InstallApplicationTests
    Private ReadOnly Fx As ServiceFixture
    Private ReadOnly Folder As String
    ''' <summary>The packages' Web.config, naming the configuration database's server.</summary>
    Private ReadOnly WebConfig As String

    Public Sub New(fx As ServiceFixture)
        Me.Fx = fx
        ' The application is installed at /Shop, but its files go to the folder NewShop.
        Folder = fx.SiteFolder("NewShop")
        fx.DropDatabases()
        ' WriteSite with no arguments leaves only the root application "/", so the assertions
        ' below can expect {"/"} after a failure.
        fx.WriteSite()
        ' These columns match the table CreateConfigurationDatabase builds. The post-deploy insert
        ' gives one Sales row with Active, UpdateDataModel, BackupDataModel and
        ' IncludeCompositeObjects all set to 1.
        Dim configuration = ServiceFixture.Dacpac("DbConnectionStrings", {
            New String() {"ConnStringId", "nvarchar"}, New String() {"Active", "bit"}, New String() {"UpdateDataModel", "bit"},
            New String() {"BackupDataModel", "bit"}, New String() {"IncludeCompositeObjects", "bit"}, New String() {"DacPacName", "nvarchar"}},
            "INSERT INTO DbConnectionStrings VALUES ('Sales', 1, 1, 1, 1, 'Sales')")
        ' This connection string names the database Template, yet the tests expect the
        ' configuration tables in the database Shop, which is passed to InstallApplication.
        WebConfig = "<configuration><connectionStrings><add name=""ConfConnectionString"" connectionString=""" & fx.ConnectionString("Template") & """ /></connectionStrings></configuration>"
        ' The two versions differ only in index.html, so reading that file shows which version
        ' occupies the folder.
        For Each v In {"1.2.0", "1.4.0"}
            fx.AddPackage("Shop", v, "", New Dictionary(Of String, Object) From {
                {"content/index.html", "Shop " & v}, {"content/Web.config", WebConfig}, {"content/sql/Shop.dacpac", configuration},
                {"content/sql/Sales.dacpac", ServiceFixture.Dacpac("Orders", {New String() {"Id", "int"}})}})
        Next
    End Sub

    Private Function Install(packageName As String, forceInstall As Boolean, Optional version As String = "1.2.0") As AutoUpdaterUpdateInfo
        ' The value is a JSON array with one object that maps the data model Sales to its
        ' connection string on the test SQL listener.
        Dim additionalData = "[{""Sales"": """ & Fx.ConnectionString("Sales") & """}]"
        Fx.Client.InstallApplication("Shop", "Default Web Site", Folder, "/Shop", packageName, Fx.Feed, version, "Shop", additionalData, forceInstall, False)
        ' The install runs on in the service after the call returns; WaitForOperation polls until
        ' the state stops being working.
        Return Fx.WaitForOperation()
    End Function

    <Fact>
    Public Sub InstallsTheApplicationWithItsDatabasesAndUpdatesFromThere()
        Assert.Equal(AutoUpdaterState.eStateFinishedOk, Install("Shop", False).State)
        Assert.Equal("Shop 1.2.0", File.ReadAllText(Path.Combine(Folder, "index.html")))
        ' Only the post-deploy row of Shop.dacpac can have put Sales here.
        Assert.Equal("Sales", Fx.Sql("SELECT ConnStringId FROM Shop.dbo.DbConnectionStrings").Rows(0)(0))
        ' Sales.dacpac declares only Orders.Id.
        Assert.Equal({"Id"}, Fx.Columns("Sales", "Orders"))
        Dim list = Fx.Client.getInstalledVersions("Shop", "Shop", Fx.Feed, "1.2.0", "Default Web Site", "/Shop", False)
        Assert.True(list(0).IsCurrent)
        Assert.Equal("Shop", list(0).DatabaseName)
        Assert.Equal("1.4.0", list(1).VersionNumber)

        ' UpdateNewVersion and setCurrentVersion are each awaited in turn. index.html is only
        ' checked after the second, when 1.4.0 is expected in Folder.
        Fx.Client.UpdateNewVersion("Shop", "Default Web Site", Folder, "/Shop", "Shop", Fx.Feed, "1.2.0", "1.4.0", False, False)
        Assert.Equal(AutoUpdaterState.eStateFinishedOk, Fx.WaitForOperation().State)
        Fx.Client.setCurrentVersion("Shop", "Default Web Site", Folder, "/Shop", "Shop", Fx.Feed, "1.2.0", "1.4.0", False)
        Assert.Equal(AutoUpdaterState.eStateFinishedOk, Fx.WaitForOperation().State)
        Assert.Equal("Shop 1.4.0", File.ReadAllText(Path.Combine(Folder, "index.html")))
    End Sub

    <Fact>
    Public Sub InstallingAgainWaitsForForceInstall()
        Install("Shop", False)
        File.WriteAllText(Path.Combine(Folder, "index.html"), "changed")
        ' The second install without forcing stops at eStateWaitingForResponse, and the
        ' hand-edited file is left as it is.
        Assert.Equal(AutoUpdaterState.eStateWaitingForResponse, Install("Shop", False).State)
        Assert.Equal("changed", File.ReadAllText(Path.Combine(Folder, "index.html")))
        ' With forceInstall True, the package content replaces the edited file.
        Assert.Equal(AutoUpdaterState.eStateFinishedOk, Install("Shop", True).State)
        Assert.Equal("Shop 1.2.0", File.ReadAllText(Path.Combine(Folder, "index.html")))
    End Sub

    <Fact>
    Public Sub AnInstallThatFailsMidwayRemovesWhatItMade()
        ' This 1.3.0 package has a DbConnectionStrings without the UpdateDataModel,
        ' BackupDataModel and IncludeCompositeObjects columns, and no Sales.dacpac. The test
        ' expects the install to end in error.
        Fx.AddPackage("Shop", "1.3.0", "", New Dictionary(Of String, Object) From {
            {"content/index.html", "Shop 1.3.0"}, {"content/sql/Shop.dacpac", ServiceFixture.Dacpac("DbConnectionStrings", {
                New String() {"ConnStringId", "nvarchar"}, New String() {"Active", "bit"}, New String() {"DacPacName", "nvarchar"}},
                "INSERT INTO DbConnectionStrings VALUES ('Sales', 1, 'Sales')")},
            {"content/Web.config", WebConfig}})
        Dim info = Install("Shop", False, "1.3.0")
        Assert.Equal(AutoUpdaterState.eStateFinishedError, info.State)
        ' The /Shop application must be gone again, leaving only the root.
        Assert.Equal({"/"}, XDocument.Load(Fx.IisStore).Descendants("application").Select(Function(a) CStr(a.Attribute("path"))))
        Assert.False(Directory.Exists(Folder))
        ' The Shop and Sales databases must be gone, leaving only master.
        Assert.Equal({"master"}, Fx.Databases())
    End Sub

    <Fact>
    Public Sub AnUnknownPackageEndsInErrorAndLeavesNothing()
        ' No Unknown.*.nupkg exists in the feed.
        Dim info = Install("Unknown", False)
        Assert.Equal(AutoUpdaterState.eStateFinishedError, info.State)
        Assert.Equal({"/"}, XDocument.Load(Fx.IisStore).Descendants("application").Select(Function(a) CStr(a.Attribute("path"))))
        Assert.Equal({"master"}, Fx.Databases())
    End Sub
End Class
