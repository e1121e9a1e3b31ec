Imports System.ServiceModel
Imports Xunit

''' <summary>
''' Each class in the "service" collection receives the same ServiceFixture. xUnit builds a new
''' instance of the class for every fact, so this constructor runs again before each test.
''' </summary>
<Collection("service")>
Public Class CheckVersionTests
    Private ReadOnly Fx As ServiceFixture

    Public Sub New(fx As ServiceFixture)
        Me.Fx = fx
        ' File.Create in AddPackage overwrites Tool.<version>.nupkg, so running this again before
        ' every test replaces the same three feed files instead of piling up copies.
        fx.AddPackage("Tool", "1.0.0", "first")
        fx.AddPackage("Tool", "1.1.0", "second")
        fx.AddPackage("Tool", "1.2.0-beta", "beta")
    End Sub

    <Fact>
    Public Sub NewestStableVersionWithItsReleaseNotes()
        ' The newest stable version is 1.1.0, because 1.2.0-beta is a prerelease and False is
        ' passed as the last argument.
        Dim info = Fx.Client.checkVersion("Tool", Fx.Feed, "1.0.0", False)
        Assert.Equal("1.1.0", info.LastVersion)
        Assert.Equal("second", info.ReleaseNotes)
    End Sub

    <Fact>
    Public Sub PrereleaseOnlyWhenAsked()
        Dim info = Fx.Client.checkVersion("Tool", Fx.Feed, "1.0.0", True)
        Assert.Equal("1.2.0-beta", info.LastVersion)
        Assert.Equal("beta", info.ReleaseNotes)
    End Sub

    <Fact>
    Public Sub UnknownPackageIsAFault()
        Assert.ThrowsAny(Of FaultException)(Sub() Fx.Client.checkVersion("Missing", Fx.Feed, "1.0.0", False))
    End Sub

    <Fact>
    Public Sub ProgressReportsTheSharedState()
        Dim info = Fx.Client.checkUpdateProgress()
        ' The expected values come from the static AutoUpdaterService.Cfg, so the test checks that
        ' progress reports exactly that shared state and status text.
        Assert.Equal(AutoUpdaterService.Cfg.State, info.State)
        Assert.Equal(AutoUpdaterService.Cfg.StatusText, info.StatusText)
    End Sub
End Class
