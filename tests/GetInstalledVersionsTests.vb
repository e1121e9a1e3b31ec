Imports System.ServiceModel
Imports Xunit

''' <summary>
''' The fixture's feed and IIS store are shared with the other classes, so this constructor rebuilds
''' what these tests read.
''' </summary>
<Collection("service")>
Public Class GetInstalledVersionsTests
    Private ReadOnly Fx As ServiceFixture

    Public Sub New(fx As ServiceFixture)
        Me.Fx = fx
        ' Re-adding before every test restores these release notes, even if another class has
        ' overwritten Shop.1.4.0.nupkg in the shared feed.
        fx.AddPackage("Shop", "1.4.0", "Shop 1.4.0 notes")
        fx.AddPackage("Shop", "1.5.0-beta", "beta")
        ' Only the Web.configs are written; no databases are created, and listing versions does
        ' not touch any.
        fx.WriteSite({"/Shop", "Shop", "Shop"}, {"/Shop_1_1_0", "Shop_1_1_0", "Shop_1_1_0"}, {"/Shop_1_3_0", "Shop_1_3_0", "Shop_1_3_0"})
    End Sub

    <Fact>
    Public Sub CurrentThenUpdateThenTheVersionsBesideIt()
        ' The expected order for current 1.2.0 is current, then the 1.4.0 update, then 1.1.0 as
        ' old (below 1.2.0), then 1.3.0 as new (above 1.2.0).
        Dim list = Fx.Client.getInstalledVersions("Shop", "Shop", Fx.Feed, "1.2.0", "Default Web Site", "/Shop", False)
        Assert.Equal(4, list.Count)
        Assert.True(list(0).IsCurrent)
        Assert.Equal("1.2.0", list(0).VersionNumber)
        Assert.Equal("Shop", list(0).DatabaseName)
        Assert.True(list(1).IsUpdate)
        Assert.Equal("1.4.0", list(1).VersionNumber)
        Assert.Equal("Shop 1.4.0 notes", list(1).ReleaseNotes)
        Assert.True(list(2).IsOld)
        Assert.Equal("1.1.0", list(2).VersionNumber)
        Assert.Equal("Shop_1_1_0", list(2).DatabaseName)
        Assert.True(list(3).IsNew)
        Assert.Equal("/Shop_1_3_0", list(3).VirtualPath)
    End Sub

    <Fact>
    Public Sub NoUpdateWhenTheNewestIsRunning()
        ' With 1.4.0 running there is no update entry, so the list runs current, 1.1.0, 1.3.0.
        ' That makes index 2 Shop_1_3_0, which is old because 1.3.0 is below 1.4.0.
        Dim list = Fx.Client.getInstalledVersions("Shop", "Shop", Fx.Feed, "1.4.0", "Default Web Site", "/Shop", False)
        Assert.DoesNotContain(list, Function(v) v.IsUpdate)
        Assert.True(list(2).IsOld)
    End Sub

    <Fact>
    Public Sub APrereleaseNewestIsOfferedWhenPrereleasesAreAsked()
        ' With prereleases allowed, 1.5.0-beta outranks 1.4.0 as the offered update.
        Dim list = Fx.Client.getInstalledVersions("Shop", "Shop", Fx.Feed, "1.2.0", "Default Web Site", "/Shop", True)
        Assert.True(list(1).IsUpdate)
        Assert.Equal("1.5.0-beta", list(1).VersionNumber)
        Assert.Equal("beta", list(1).ReleaseNotes)
    End Sub

    <Fact>
    Public Sub MissingSiteIsAFault()
        ' The store written above has only "Default Web Site", so "Nope" names no site.
        Assert.ThrowsAny(Of FaultException)(Sub() Fx.Client.getInstalledVersions("Shop", "Shop", Fx.Feed, "1.2.0", "Nope", "/Shop", False))
    End Sub
End Class
