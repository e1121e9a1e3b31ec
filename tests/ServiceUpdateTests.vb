Imports System.IO
Imports Xunit

''' <summary>
''' Shop 1.2.0 at /Shop, a feed holding Shop 1.4.0 and the service's own package at a version
''' above the running one.
''' </summary>
<Collection("service")>
Public Class ServiceUpdateTests
    Private ReadOnly Fx As ServiceFixture
    Private ReadOnly Marker As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ServiceMarker.txt")

    Public Sub New(fx As ServiceFixture)
        Me.Fx = fx
        fx.DropDatabases()
        fx.WriteSite({"/Shop", "Shop", "Shop"})
        fx.CreateConfigurationDatabase("Shop")
        fx.AddPackage("Shop", "1.4.0", "", New Dictionary(Of String, Object) From {{"content/index.html", "Shop 1.4.0"}})
        fx.AddPackage("OBRIVIAWelveTias", "9.0.0", "", New Dictionary(Of String, Object) From {{"lib/net472/ServiceMarker.txt", "9.0.0"}})
    End Sub

    <Fact>
    Public Sub UpdateStopsTheServiceForItsNewVersionAndTheNextStartFinishesIt()
        Fx.Client.UpdateNewVersion("Shop", "Default Web Site", Fx.SiteFolder("Shop"), "/Shop", "Shop", Fx.Feed, "1.2.0", "1.4.0", False, False)
        Dim deadline = DateTime.Now.AddSeconds(30)
        While Fx.Service.serviceHost IsNot Nothing AndAlso DateTime.Now < deadline
            Threading.Thread.Sleep(100)
        End While
        Assert.Null(Fx.Service.serviceHost)
        Assert.Equal(AutoUpdaterState.eStateServiceRestarted, AutoUpdateServiceConfig.Load().State)
        Assert.Equal("9.0.0", File.ReadAllText(Marker))
        Assert.False(Directory.Exists(Fx.SiteFolder("Shop_1_4_0")))

        ' The next start: the feed no longer holds a newer service, so the update runs to its end.
        File.Delete(Path.Combine(Fx.Feed, "OBRIVIAWelveTias.9.0.0.nupkg"))
        Fx.ServiceControl("OnStart", New Object() {New String() {}})
        Assert.Equal(AutoUpdaterState.eStateFinishedOk, Fx.WaitForOperation().State)
        Assert.Equal("Shop 1.4.0", File.ReadAllText(Path.Combine(Fx.SiteFolder("Shop_1_4_0"), "index.html")))
        File.Delete(Marker)
    End Sub
End Class
