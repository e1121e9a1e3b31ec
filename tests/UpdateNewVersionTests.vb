Imports System.IO
Imports System.Xml.Linq
Imports Xunit

''' <summary>
''' Shop 1.2.0 at /Shop with its data model Sales (Active, UpdateDataModel, BackupDataModel), and
''' a feed holding Shop 1.4.0 whose Sales.dacpac adds the column Total.
''' </summary>
<Collection("service")>
Public Class UpdateNewVersionTests
    Private ReadOnly Fx As ServiceFixture

    Public Sub New(fx As ServiceFixture)
        Me.Fx = fx
        fx.WriteShopWithSales()
    End Sub

    ''' <summary>
    ''' Always updates from 1.2.0 and does not wait for the result, so each test calls
    ''' WaitForOperation itself.
    ''' </summary>
    Private Sub Update(newVersion As String, forceUpdate As Boolean)
        Fx.Client.UpdateNewVersion("Shop", "Default Web Site", Fx.SiteFolder("Shop"), "/Shop", "Shop", Fx.Feed, "1.2.0", newVersion, forceUpdate, False)
    End Sub

    ''' <summary>
    ''' Takes the first add element anywhere in the folder's Web.config whose name matches, and
    ''' returns the Initial Catalog of its connection string. First throws if no element matches.
    ''' </summary>
    Private Function Catalog(folder As String, name As String) As String
        Dim add = XDocument.Load(Path.Combine(Fx.SiteFolder(folder), "Web.config")).Descendants("add").First(Function(a) CStr(a.Attribute("name")) = name)
        Return New SqlClient.SqlConnectionStringBuilder(CStr(add.Attribute("connectionString"))).InitialCatalog
    End Function

    <Fact>
    Public Sub InstallsTheVersionBesideTheCurrentOne()
        Update("1.4.0", False)
        Assert.Equal(AutoUpdaterState.eStateFinishedOk, Fx.WaitForOperation().State)
        Assert.Equal("Shop 1.4.0", File.ReadAllText(Path.Combine(Fx.SiteFolder("Shop_1_4_0"), "index.html")))
        ' The new version gets its own configuration database and a prefixed copy of Sales, and
        ' the dacpac adds Total to that copy. The current Sales and Shop databases stay as they
        ' were.
        Assert.Equal("Shop_1_4_0", Catalog("Shop_1_4_0", "ConfConnectionString"))
        Assert.Equal("Shop_1_4_0_Sales", Catalog("Shop_1_4_0", "Sales"))
        Assert.Equal({"Id", "Total"}, Fx.Columns("Shop_1_4_0_Sales", "Orders"))
        Assert.Equal({"Id"}, Fx.Columns("Sales", "Orders"))
        Assert.Equal("Shop", Catalog("Shop", "ConfConnectionString"))
        Assert.Equal("Shop", File.ReadAllText(Path.Combine(Fx.SiteFolder("Shop"), "index.html")))
        ' The list is asked for with 1.2.0 as the current version: the installed 1.4.0 counts as
        ' new, and nothing is marked as an update.
        Dim list = Fx.Client.getInstalledVersions("Shop", "Shop", Fx.Feed, "1.2.0", "Default Web Site", "/Shop", False)
        Assert.DoesNotContain(list, Function(v) v.IsUpdate)
        Assert.True(list.Single(Function(v) v.VersionNumber = "1.4.0").IsNew)
    End Sub

    <Fact>
    Public Sub AVersionTheFeedLacksEndsInError()
        ' 1.9.0 is not in the feed, so the operation ends in error and its message names the
        ' missing version.
        Update("1.9.0", False)
        Dim info = Fx.WaitForOperation()
        Assert.Equal(AutoUpdaterState.eStateFinishedError, info.State)
        Assert.Contains("1.9.0", info.ErrorMessage)
    End Sub

    <Fact>
    Public Sub AnInstalledVersionIsReplacedOnlyWithForceUpdate()
        Update("1.4.0", False)
        Fx.WaitForOperation()
        ' stale.txt shows whether the folder gets rebuilt. A repeat without force waits for a
        ' response and keeps the file. The forced repeat replaces the folder and recreates
        ' Shop_1_4_0_Sales.
        File.WriteAllText(Path.Combine(Fx.SiteFolder("Shop_1_4_0"), "stale.txt"), "")
        Update("1.4.0", False)
        Assert.Equal(AutoUpdaterState.eStateWaitingForResponse, Fx.WaitForOperation().State)
        Assert.True(File.Exists(Path.Combine(Fx.SiteFolder("Shop_1_4_0"), "stale.txt")))
        Update("1.4.0", True)
        Assert.Equal(AutoUpdaterState.eStateFinishedOk, Fx.WaitForOperation().State)
        Assert.False(File.Exists(Path.Combine(Fx.SiteFolder("Shop_1_4_0"), "stale.txt")))
        Assert.Contains("Shop_1_4_0_Sales", Fx.Databases())
    End Sub
End Class
