Imports System.IO
Imports System.Xml.Linq
Imports Xunit

''' <summary>
''' Shop 1.2.0 current at /Shop with its data model Sales, after the update that installed 1.4.0
''' beside it.
''' </summary>
<Collection("service")>
Public Class SetCurrentVersionTests
    Private ReadOnly Fx As ServiceFixture

    ''' <summary>
    ''' Each test starts after a finished install of 1.4.0 beside the current 1.2.0, so the
    ''' Shop_1_4_0 folder, its application and its databases already exist. The assert here makes a
    ''' failed install fail the test before any switch is tried.
    ''' </summary>
    Public Sub New(fx As ServiceFixture)
        Me.Fx = fx
        fx.WriteShopWithSales()
        fx.Client.UpdateNewVersion("Shop", "Default Web Site", fx.SiteFolder("Shop"), "/Shop", "Shop", fx.Feed, "1.2.0", "1.4.0", False, False)
        Assert.Equal(AutoUpdaterState.eStateFinishedOk, fx.WaitForOperation().State)
    End Sub

    ''' <summary>
    ''' Starts the switch and then blocks in WaitForOperation, so callers get the final
    ''' AutoUpdaterUpdateInfo with its State and StatusText. forceUpdate is passed through
    ''' unchanged.
    ''' </summary>
    Private Function Switch(currentVersion As String, newVersion As String, forceUpdate As Boolean) As AutoUpdaterUpdateInfo
        Fx.Client.setCurrentVersion("Shop", "Default Web Site", Fx.SiteFolder("Shop"), "/Shop", "Shop", Fx.Feed, currentVersion, newVersion, forceUpdate)
        Return Fx.WaitForOperation()
    End Function

    ''' <summary>
    ''' Reads every application path from the IIS store file and sorts them, so the assertions do
    ''' not depend on the order of elements in the file.
    ''' </summary>
    Private Function Applications() As List(Of String)
        Return XDocument.Load(Fx.IisStore).Descendants("application").Select(Function(a) CStr(a.Attribute("path"))).OrderBy(Function(p) p).ToList()
    End Function

    Private Function WebConfig(folder As String) As String
        Return File.ReadAllText(Path.Combine(Fx.SiteFolder(folder), "Web.config"))
    End Function

    <Fact>
    Public Sub SwitchesToTheNewVersionAndMovesTheCurrentOneAside()
        Assert.Equal(AutoUpdaterState.eStateFinishedOk, Switch("1.2.0", "1.4.0", False).State)
        Assert.Equal("Shop 1.4.0", File.ReadAllText(Path.Combine(Fx.SiteFolder("Shop"), "index.html")))
        Assert.Equal("Shop", File.ReadAllText(Path.Combine(Fx.SiteFolder("Shop_1_2_0"), "index.html")))
        Assert.Equal({"/", "/Shop", "/Shop_1_2_0"}, Applications())
        ' The copies took the current names; 1.2.0's databases went aside.
        Assert.Equal({"Id", "Total"}, Fx.Columns("Sales", "Orders"))
        ' The 1.2.0 data model went aside under its prefixed name Shop_1_2_0_Sales, and it still
        ' has only the Id column. The Total column now sits in the database named Sales.
        Assert.Equal({"Id"}, Fx.Columns("Shop_1_2_0_Sales", "Orders"))
        Assert.Contains("Shop_1_2_0", Fx.Databases())
        Assert.Contains("key=""DisableCronJobs"" value=""true""", WebConfig("Shop_1_2_0"))
        Assert.Contains("key=""DisableCronJobs"" value=""false""", WebConfig("Shop"))
        ' The connection strings are protected, and still read back.
        Assert.Contains("EncryptedData", WebConfig("Shop"))
        ' The aside copy's connection strings are encrypted, so no plain Initial Catalog appears
        ' in its Web.config text.
        Assert.DoesNotContain("Initial Catalog", WebConfig("Shop_1_2_0"))
        ' The assertions rely on the list order: entry 0 is the current install on the Shop
        ' database, and entry 1 is the old one on Shop_1_2_0.
        Dim list = Fx.Client.getInstalledVersions("Shop", "Shop", Fx.Feed, "1.4.0", "Default Web Site", "/Shop", False)
        Assert.Equal("Shop", list(0).DatabaseName)
        Assert.True(list(1).IsOld)
        Assert.Equal("Shop_1_2_0", list(1).DatabaseName)
        ' Reading through System.Configuration decrypts the protected section. This shows the
        ' aside copy's Sales entry now points at the renamed database.
        Dim sales = Configuration.ConfigurationManager.OpenMappedExeConfiguration(New Configuration.ExeConfigurationFileMap With {.ExeConfigFilename = Path.Combine(Fx.SiteFolder("Shop_1_2_0"), "Web.config")}, Configuration.ConfigurationUserLevel.None).ConnectionStrings.ConnectionStrings("Sales")
        Assert.Equal("Shop_1_2_0_Sales", New SqlClient.SqlConnectionStringBuilder(sales.ConnectionString).InitialCatalog)
    End Sub

    <Fact>
    Public Sub SwitchingBackWaitsForForceUpdate()
        Switch("1.2.0", "1.4.0", False)
        ' A switch to a lower version without force stops at eStateWaitingForResponse, with
        ' "lower" in its status text, and leaves /Shop on 1.4.0. Only the repeat with forceUpdate
        ' True completes it.
        Dim info = Switch("1.4.0", "1.2.0", False)
        Assert.Equal(AutoUpdaterState.eStateWaitingForResponse, info.State)
        Assert.Contains("lower", info.StatusText)
        Assert.Equal("Shop 1.4.0", File.ReadAllText(Path.Combine(Fx.SiteFolder("Shop"), "index.html")))
        Assert.Equal(AutoUpdaterState.eStateFinishedOk, Switch("1.4.0", "1.2.0", True).State)
        Assert.Equal("Shop", File.ReadAllText(Path.Combine(Fx.SiteFolder("Shop"), "index.html")))
        ' Switching back restores the 1.2.0 data model under the current name, with only the Id
        ' column. The 1.4.0 version goes aside as /Shop_1_4_0.
        Assert.Equal({"Id"}, Fx.Columns("Sales", "Orders"))
        Assert.Equal({"/", "/Shop", "/Shop_1_4_0"}, Applications())
    End Sub

    <Fact>
    Public Sub AFailedSwitchIsUndone()
        ' The database names are snapshotted before the switch. Deleting the 1.4.0 folder then
        ' makes the switch fail, and the checks below show that databases, columns, applications,
        ' content and the cron setting are all back as before, with no Shop_1_2_0 folder left.
        Dim databases = Fx.Databases().OrderBy(Function(n) n).ToList()
        Directory.Delete(Fx.SiteFolder("Shop_1_4_0"), True)
        Dim info = Switch("1.2.0", "1.4.0", False)
        Assert.Equal(AutoUpdaterState.eStateFinishedError, info.State)
        Assert.Equal(databases, Fx.Databases().OrderBy(Function(n) n))
        Assert.Equal({"Id"}, Fx.Columns("Sales", "Orders"))
        Assert.Equal({"/", "/Shop", "/Shop_1_4_0"}, Applications())
        Assert.Equal("Shop", File.ReadAllText(Path.Combine(Fx.SiteFolder("Shop"), "index.html")))
        Assert.Contains("key=""DisableCronJobs"" value=""false""", WebConfig("Shop"))
        Assert.False(Directory.Exists(Fx.SiteFolder("Shop_1_2_0")))
    End Sub
End Class
