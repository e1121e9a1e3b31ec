Imports System.IO
Imports System.ServiceModel
Imports System.Xml.Linq
Imports NuGet.Packaging
Imports NuGet.Versioning
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Hosts the program's AutoUpdaterService in a ServiceHost on loopback, as OnStart does, and
''' gives a WCF client for it, a scratch folder, an IIS store and a local package feed.
''' </summary>
Public Class ServiceFixture
    Implements IDisposable

    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "welvetias-tests-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Feed As String = Path.Combine(Root, "feed")
    Public ReadOnly IisStore As String = Path.Combine(Root, "iis.xml")
    Public ReadOnly Host As ServiceHost
    Public ReadOnly Client As IAutoUpdaterService
    Private ReadOnly Address As String = "http://127.0.0.1:" & (18000 + New Random().Next(1000)).ToString() & "/AutoUpdaterService"

    Public Sub New()
        Directory.CreateDirectory(Feed)
        Environment.SetEnvironmentVariable("WELVETIAS_IIS_STORE", IisStore)
        Host = New ServiceHost(New AutoUpdaterService())
        Host.AddServiceEndpoint(GetType(IAutoUpdaterService), New BasicHttpBinding(), Address)
        Host.Open()
        Client = New ChannelFactory(Of IAutoUpdaterService)(New BasicHttpBinding(), Address).CreateChannel()
    End Sub

    ''' <summary>Writes a package into the feed; files maps a path in the package to its text.</summary>
    Public Sub AddPackage(id As String, version As String, releaseNotes As String, Optional files As Dictionary(Of String, String) = Nothing)
        Dim builder As New PackageBuilder()
        builder.Id = id
        builder.Version = NuGetVersion.Parse(version)
        builder.Description = id
        builder.Authors.Add("tests")
        builder.ReleaseNotes = releaseNotes
        If files Is Nothing Then files = New Dictionary(Of String, String) From {{"content/readme.txt", id}}
        For Each f In files
            Dim bytes = Text.Encoding.UTF8.GetBytes(f.Value)
            builder.Files.Add(New PhysicalPackageFile(New MemoryStream(bytes)) With {.TargetPath = f.Key})
        Next
        Using s = File.Create(Path.Combine(Feed, id & "." & version & ".nupkg"))
            builder.Save(s)
        End Using
    End Sub

    ''' <summary>
    ''' An IIS store with "Default Web Site" and the pool ShopPool, holding one application per
    ''' {virtual path, folder name, configuration database}, each with its folder and Web.config.
    ''' </summary>
    Public Sub WriteSite(ParamArray apps As String()())
        Dim site As New XElement("site", New XAttribute("name", "Default Web Site"))
        For Each app In apps
            Dim folder = SiteFolder(app(1))
            Directory.CreateDirectory(folder)
            File.WriteAllText(Path.Combine(folder, "index.html"), app(1))
            Dim config As New XElement("configuration",
                New XElement("appSettings", New XElement("add", New XAttribute("key", "DisableCronJobs"), New XAttribute("value", "false"))),
                New XElement("connectionStrings", New XElement("add", New XAttribute("name", "ConfConnectionString"), New XAttribute("connectionString", ConnectionString(app(2))), New XAttribute("providerName", "System.Data.SqlClient"))))
            config.Save(Path.Combine(folder, "Web.config"))
            site.Add(New XElement("application", New XAttribute("path", app(0)), New XAttribute("applicationPool", "ShopPool"),
                                  New XElement("virtualDirectory", New XAttribute("path", "/"), New XAttribute("physicalPath", folder))))
        Next
        Dim iis As New XElement("iis", site, New XElement("applicationPool", New XAttribute("name", "ShopPool"), New XAttribute("state", "Started")))
        iis.Save(IisStore)
    End Sub

    Public Function SiteFolder(name As String) As String
        Return Path.Combine(Root, "sites", name)
    End Function

    Public Function ConnectionString(database As String) As String
        Return "Data Source=127.0.0.1;Initial Catalog=" & database & ";User ID=sa;Password=x"
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Host.Close()
        Try
            Directory.Delete(Root, True)
        Catch
        End Try
    End Sub
End Class

<CollectionDefinition("service")>
Public Class ServiceCollection
    Implements ICollectionFixture(Of ServiceFixture)
End Class
