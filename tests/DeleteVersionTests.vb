Imports System.IO
Imports System.ServiceModel
Imports System.Xml.Linq
Imports Xunit

''' <summary>
''' The Shop site: current 1.2.0 at /Shop, 1.1.0 and 1.3.0 beside it, each with its databases on
''' the SQL Server stand-in; Sales is updated with each version, Archive is not, Old is inactive.
''' </summary>
<Collection("service")>
Public Class DeleteVersionTests
    Private ReadOnly Fx As ServiceFixture
    ''' <summary>
    ''' This folder lies under the test binaries, not under the fixture's Root. AddPackage with
    ''' folder:=LocalPackage writes LocalPackage\Shop.1.1.0.nupkg.
    ''' </summary>
    Private ReadOnly LocalPackage As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "packages", "Shop.1.1.0")

    Public Sub New(fx As ServiceFixture)
        Me.Fx = fx
        ' The databases start from master alone, so the counts below follow from this constructor
        ' only: master, Shop from CreateConfigurationDatabase and the seven from the loop give 9.
        fx.DropDatabases()
        ' /Shop_1_1_0 and /Shop_1_3_0 each point Sales at their own copy, while all three
        ' applications share the Archive database.
        fx.WriteSite({"/Shop", "Shop", "Shop", "Sales=Sales", "Archive=Archive"},
                     {"/Shop_1_1_0", "Shop_1_1_0", "Shop_1_1_0", "Sales=Shop_1_1_0_Sales", "Archive=Archive"},
                     {"/Shop_1_3_0", "Shop_1_3_0", "Shop_1_3_0", "Sales=Shop_1_3_0_Sales", "Archive=Archive"})
        ' No database named Old is created in the loop below.
        fx.CreateConfigurationDatabase("Shop", {"Sales", True, True, True, "Sales"}, {"Archive", True, False, False, "Archive"}, {"Old", False, True, True, "Old"})
        ' Shop_1_1_0_Archive exists, although no Web.config names it.
        For Each db In {"Shop_1_1_0", "Shop_1_3_0", "Sales", "Archive", "Shop_1_1_0_Sales", "Shop_1_3_0_Sales", "Shop_1_1_0_Archive"}
            fx.Sql("CREATE DATABASE [" & db & "]")
        Next
        ' The directory LocalPackage therefore exists when a test starts. The first test expects
        ' deleteVersion to remove it.
        fx.AddPackage("Shop", "1.1.0", "", folder:=LocalPackage)
        ' A new start: the data models are read again from the configuration database.
        Dim restarted As New AutoUpdaterService()
    End Sub

    ''' <summary>
    ''' Applications are listed in store order, and WriteSite writes the root "/" first, so the
    ''' lists asserted below start with "/".
    ''' </summary>
    Private Function Applications() As List(Of String)
        Return XDocument.Load(Fx.IisStore).Descendants("application").Select(Function(a) CStr(a.Attribute("path"))).ToList()
    End Function

    <Fact>
    Public Sub DeletesTheVersionItsFolderDatabasesAndPackage()
        ' The local feed also holds packages as plain files, 1.1.0 and an older one.
        Dim packages = Path.GetDirectoryName(LocalPackage)
        ' These files go to the parent of LocalPackage, giving packages\Shop.1.0.0.nupkg and
        ' packages\Shop.1.1.0.nupkg.
        Fx.AddPackage("Shop", "1.0.0", "", folder:=packages)
        Fx.AddPackage("Shop", "1.1.0", "", folder:=packages)
        ' This deletes 1.1.0 while 1.2.0 is current at /Shop.
        Fx.Client.deleteVersion("Shop", "Default Web Site", Fx.SiteFolder("Shop"), "/Shop", "Shop", "1.2.0", "1.1.0")
        Assert.False(File.Exists(Path.Combine(packages, "Shop.1.1.0.nupkg")))
        Assert.True(File.Exists(Path.Combine(packages, "Shop.1.0.0.nupkg")))
        ' The file lies outside Root, so the fixture's Dispose would not remove it; it is deleted
        ' here so it does not carry over to later runs.
        File.Delete(Path.Combine(packages, "Shop.1.0.0.nupkg"))
        Assert.Equal({"/", "/Shop", "/Shop_1_3_0"}, Applications())
        Assert.False(Directory.Exists(Fx.SiteFolder("Shop_1_1_0")))
        Assert.False(Directory.Exists(LocalPackage))
        Dim dbs = Fx.Databases()
        Assert.DoesNotContain("Shop_1_1_0", dbs)
        ' The database the 1.1.0 Web.config names for Sales is dropped.
        Assert.DoesNotContain("Shop_1_1_0_Sales", dbs)
        ' Archive is not updated with the versions, so its copy is not the version's.
        Assert.Contains("Shop_1_1_0_Archive", dbs)
        ' The Sales copy of the other version beside it survives.
        Assert.Contains("Shop_1_3_0_Sales", dbs)
    End Sub

    <Fact>
    Public Sub TheCurrentOrAnUnknownVersionIsAFaultAndChangesNothing()
        ' Deleting the running version 1.2.0 is refused.
        Assert.ThrowsAny(Of FaultException)(Sub() Fx.Client.deleteVersion("Shop", "Default Web Site", Fx.SiteFolder("Shop"), "/Shop", "Shop", "1.2.0", "1.2.0"))
        ' 9.9.9 has no application beside /Shop.
        Assert.ThrowsAny(Of FaultException)(Sub() Fx.Client.deleteVersion("Shop", "Default Web Site", Fx.SiteFolder("Shop"), "/Shop", "Shop", "1.2.0", "9.9.9"))
        ' Four applications remain: "/", /Shop, /Shop_1_1_0 and /Shop_1_3_0.
        Assert.Equal(4, Applications().Count)
        ' All 9 databases counted in the constructor remain.
        Assert.Equal(9, Fx.Databases().Count)
        Assert.True(Directory.Exists(LocalPackage))
    End Sub

    <Fact>
    Public Sub UninstallRemovesEveryVersionOnTheFirstCallAfterStart()
        ' The constructor has just created a new AutoUpdaterService, so this is the first call
        ' after a start.
        Fx.Client.UninstallApplication("Shop", "Default Web Site", Fx.SiteFolder("Shop"), "/Shop", "Shop", "1.2.0")
        Assert.Equal({"/"}, Applications())
        ' The site root had no Web.config when the test began, and none may be left there.
        Assert.False(File.Exists(Path.Combine(Fx.SiteFolder(""), "Web.config")))
        Assert.False(Directory.Exists(Fx.SiteFolder("Shop")))
        Assert.False(Directory.Exists(Fx.SiteFolder("Shop_1_3_0")))
        ' Shop, Shop_1_1_0, Shop_1_3_0 and both versioned Sales copies are expected to be dropped.
        ' Both sides are sorted, so the order in sys.databases does not matter.
        Assert.Equal({"master", "Sales", "Archive", "Shop_1_1_0_Archive"}.OrderBy(Function(n) n), Fx.Databases().OrderBy(Function(n) n))
    End Sub

    <Fact>
    Public Sub APrereleaseBesideIsListedAndDeleted()
        ' This puts Shop.1.5.0-beta.nupkg in the shared feed.
        Fx.AddPackage("Shop", "1.5.0-beta", "beta")
        ' WriteSite rewrites the whole IIS store, so only /Shop and the beta remain as
        ' applications. The 1_1_0 and 1_3_0 folders stay on disk.
        Fx.WriteSite({"/Shop", "Shop", "Shop", "Sales=Sales", "Archive=Archive"},
                     {"/Shop_1_5_0-beta", "Shop_1_5_0-beta", "Shop_1_5_0-beta", "Sales=Shop_1_5_0-beta_Sales", "Archive=Archive"})
        Fx.Sql("CREATE DATABASE [Shop_1_5_0-beta]")
        Fx.Sql("CREATE DATABASE [Shop_1_5_0-beta_Sales]")
        ' Passing True admits prereleases, so 1.5.0-beta is the newest in the feed and is also
        ' installed beside /Shop.
        Dim list = Fx.Client.getInstalledVersions("Shop", "Shop", Fx.Feed, "1.2.0", "Default Web Site", "/Shop", True)
        ' The version beside replaces the offer of the same version as an update.
        Assert.Equal(2, list.Count)
        Assert.True(list(1).IsNew)
        Assert.Equal("/Shop_1_5_0-beta", list(1).VirtualPath)
        ' DatabaseName is the configuration database written into that folder's Web.config, not a
        ' data-model database.
        Assert.Equal("Shop_1_5_0-beta", list(1).DatabaseName)
        ' The version string 1.5.0-beta corresponds to the folder and path suffix 1_5_0-beta.
        Fx.Client.deleteVersion("Shop", "Default Web Site", Fx.SiteFolder("Shop"), "/Shop", "Shop", "1.2.0", "1.5.0-beta")
        Assert.Equal({"/", "/Shop"}, Applications())
        Assert.False(Directory.Exists(Fx.SiteFolder("Shop_1_5_0-beta")))
        Assert.DoesNotContain("Shop_1_5_0-beta", Fx.Databases())
        Assert.DoesNotContain("Shop_1_5_0-beta_Sales", Fx.Databases())
    End Sub
End Class
