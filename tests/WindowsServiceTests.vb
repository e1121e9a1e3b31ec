Imports System.IO
Imports System.ServiceModel
Imports Xunit

<Collection("service")>
Public Class WindowsServiceTests
    Private ReadOnly Fx As ServiceFixture

    Public Sub New(fx As ServiceFixture)
        Me.Fx = fx
    End Sub

    <Fact>
    Public Sub StopClosesTheEndpointAndStartOpensItAgain()
        ' After OnStop the host is gone, so a fresh channel to the same address fails. OnStart
        ' with an empty argument array opens the endpoint again, and it then reports the state
        ' held in AutoUpdaterService.Cfg.
        Fx.ServiceControl("OnStop")
        Assert.Null(Fx.Service.serviceHost)
        Dim client = New ChannelFactory(Of IAutoUpdaterService)(New BasicHttpBinding(), ServiceFixture.Address).CreateChannel()
        Assert.ThrowsAny(Of CommunicationException)(Sub() client.checkUpdateProgress())
        Fx.ServiceControl("OnStart", New Object() {New String() {}})
        Assert.Equal(AutoUpdaterService.Cfg.State, Fx.Client.checkUpdateProgress().State)
    End Sub

    <Fact>
    Public Sub AnUnknownArgumentIsReported()
        ' Main writes to Console.Out, so the output is captured in a StringWriter. The Finally
        ' block restores the writer even if Main throws, so other tests in the collection are not
        ' left writing into it.
        Dim output As New StringWriter()
        Dim original = Console.Out
        Console.SetOut(output)
        Try
            ObriviaWindowsService.Main({"/x"})
        Finally
            Console.SetOut(original)
        End Try
        Assert.Equal("Invalid command line argument.", output.ToString().Trim())
    End Sub
End Class
