' Stand-in for IIS's Microsoft.Web.Administration, which can't be had here. It keeps sites,
' applications, virtual directories and application pools in one XML file, named by the
' environment variable WELVETIAS_IIS_STORE (default: iis.xml in the program's folder):
'   <iis>
'     <site name="Default Web Site">
'       <application path="/Shop" applicationPool="DefaultAppPool">
'         <virtualDirectory path="/" physicalPath="/srv/Shop" />
'       </application>
'     </site>
'     <applicationPool name="DefaultAppPool" state="Started" />
'   </iis>
' Each New ServerManager is its own snapshot of that file; CommitChanges applies the changes made
' through it to the file as it is then, as IIS does, and saves the Web.config edits made through
' GetWebConfiguration.
Option Strict On
Imports System.Collections
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Xml.Linq

Namespace Microsoft.Web.Administration

    Public Enum ObjectState
        Starting = 0
        Started = 1
        Stopping = 2
        Stopped = 3
        Unknown = 4
    End Enum

    Public Class ServerManager
        Implements IDisposable

        Friend ReadOnly Store As XDocument
        Friend ReadOnly OpenConfigurations As New List(Of Configuration)
        Private ReadOnly Changes As New List(Of Action(Of XDocument))

        Public Shared ReadOnly Property StorePath As String
            Get
                Dim p As String = Environment.GetEnvironmentVariable("WELVETIAS_IIS_STORE")
                If String.IsNullOrEmpty(p) Then p = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "iis.xml")
                Return p
            End Get
        End Property

        Public Sub New()
            Store = XDocument.Load(StorePath)
        End Sub

        Public ReadOnly Property Sites As SiteCollection
            Get
                Return New SiteCollection(Me)
            End Get
        End Property

        Public ReadOnly Property ApplicationPools As ApplicationPoolCollection
            Get
                Return New ApplicationPoolCollection(Me)
            End Get
        End Property

        ''' <summary>Records a change, to be made again on the stored file at CommitChanges.</summary>
        Friend Sub Record(change As Action(Of XDocument))
            Changes.Add(change)
        End Sub

        Friend Shared Function FindApplication(doc As XDocument, siteName As String, path As String) As XElement
            Return doc.Root.Elements("site").Where(Function(s) CStr(s.Attribute("name")) = siteName).Elements("application").FirstOrDefault(Function(a) String.Equals(CStr(a.Attribute("path")), path, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Sub CommitChanges()
            SyncLock GetType(ServerManager)
                Dim stored = XDocument.Load(StorePath)
                For Each change In Changes
                    change(stored)
                Next
                stored.Save(StorePath)
                Changes.Clear()
            End SyncLock
            For Each c In OpenConfigurations
                c.Save()
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class SiteCollection
        Implements IEnumerable(Of Site)
        Private ReadOnly Manager As ServerManager

        Friend Sub New(manager As ServerManager)
            Me.Manager = manager
        End Sub

        ''' <summary>Nothing when no site has that name, as in IIS.</summary>
        Default Public ReadOnly Property Item(name As String) As Site
            Get
                Return Me.FirstOrDefault(Function(s) String.Equals(s.Name, name, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of Site) Implements IEnumerable(Of Site).GetEnumerator
            Return Manager.Store.Root.Elements("site").Select(Function(e) New Site(Manager, e)).GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class Site
        Private ReadOnly Manager As ServerManager
        Friend ReadOnly Element As XElement

        Friend Sub New(manager As ServerManager, element As XElement)
            Me.Manager = manager
            Me.Element = element
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return CStr(Element.Attribute("name"))
            End Get
        End Property

        Public ReadOnly Property Applications As ApplicationCollection
            Get
                Return New ApplicationCollection(Manager, Me)
            End Get
        End Property
    End Class

    Public Class ApplicationCollection
        Implements IEnumerable(Of Application)
        Private ReadOnly Manager As ServerManager
        Private ReadOnly Site As Site

        Friend Sub New(manager As ServerManager, site As Site)
            Me.Manager = manager
            Me.Site = site
        End Sub

        ''' <summary>Nothing when no application has that path, as in IIS.</summary>
        Default Public ReadOnly Property Item(path As String) As Application
            Get
                Return Me.FirstOrDefault(Function(a) String.Equals(a.Path, path, StringComparison.OrdinalIgnoreCase))
            End Get
        End Property

        Public Function Add(path As String, physicalPath As String) As Application
            If Item(path) IsNot Nothing Then Throw New InvalidOperationException("Cannot add duplicate collection entry of type 'application' with unique key attribute 'path' set to '" & path & "'")
            Dim e As New XElement("application", New XAttribute("path", path), New XAttribute("applicationPool", "DefaultAppPool"),
                                  New XElement("virtualDirectory", New XAttribute("path", "/"), New XAttribute("physicalPath", physicalPath)))
            Site.Element.Add(e)
            Dim siteName = Site.Name
            Dim added As New XElement(e)
            Manager.Record(Sub(d) d.Root.Elements("site").First(Function(x) CStr(x.Attribute("name")) = siteName).Add(New XElement(added)))
            Return New Application(Manager, e)
        End Function

        Public Sub Remove(app As Application)
            Dim siteName = Site.Name
            Dim path = app.Path
            Manager.Record(Sub(d) ServerManager.FindApplication(d, siteName, path)?.Remove())
            Site.Element.Elements("application").First(Function(e) e Is app.Element).Remove()
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of Application) Implements IEnumerable(Of Application).GetEnumerator
            Return Site.Element.Elements("application").ToList().Select(Function(e) New Application(Manager, e)).GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class Application
        Private ReadOnly Manager As ServerManager
        Friend ReadOnly Element As XElement

        Friend Sub New(manager As ServerManager, element As XElement)
            Me.Manager = manager
            Me.Element = element
        End Sub

        Public Property Path As String
            Get
                Return CStr(Element.Attribute("path"))
            End Get
            Set(value As String)
                SetAttribute("path", value)
            End Set
        End Property

        Public Property ApplicationPoolName As String
            Get
                Return CStr(Element.Attribute("applicationPool"))
            End Get
            Set(value As String)
                SetAttribute("applicationPool", value)
            End Set
        End Property

        Private Sub SetAttribute(name As String, value As String)
            Dim siteName = CStr(Element.Parent.Attribute("name"))
            Dim path = Me.Path
            Manager.Record(Sub(d) ServerManager.FindApplication(d, siteName, path)?.SetAttributeValue(name, value))
            Element.SetAttributeValue(name, value)
        End Sub

        Public ReadOnly Property VirtualDirectories As IEnumerable(Of VirtualDirectory)
            Get
                Return Element.Elements("virtualDirectory").Select(Function(e) New VirtualDirectory(Manager, e)).ToList()
            End Get
        End Property

        ''' <summary>The application's own Web.config, in its first virtual directory's folder.</summary>
        Public Function GetWebConfiguration() As Configuration
            Dim c As New Configuration(IO.Path.Combine(VirtualDirectories.First().PhysicalPath, "Web.config"))
            Manager.OpenConfigurations.Add(c)
            Return c
        End Function
    End Class

    Public Class VirtualDirectory
        Private ReadOnly Manager As ServerManager
        Private ReadOnly Element As XElement

        Friend Sub New(manager As ServerManager, element As XElement)
            Me.Manager = manager
            Me.Element = element
        End Sub

        Public Property PhysicalPath As String
            Get
                Return CStr(Element.Attribute("physicalPath"))
            End Get
            Set(value As String)
                Dim siteName = CStr(Element.Parent.Parent.Attribute("name"))
                Dim appPath = CStr(Element.Parent.Attribute("path"))
                Dim path = CStr(Element.Attribute("path"))
                Manager.Record(Sub(d) ServerManager.FindApplication(d, siteName, appPath)?.Elements("virtualDirectory").FirstOrDefault(Function(v) CStr(v.Attribute("path")) = path)?.SetAttributeValue("physicalPath", value))
                Element.SetAttributeValue("physicalPath", value)
            End Set
        End Property
    End Class

    Public Class ApplicationPoolCollection
        Private ReadOnly Manager As ServerManager

        Friend Sub New(manager As ServerManager)
            Me.Manager = manager
        End Sub

        ''' <summary>Nothing when no pool has that name, as in IIS.</summary>
        Default Public ReadOnly Property Item(name As String) As ApplicationPool
            Get
                Dim e = Manager.Store.Root.Elements("applicationPool").FirstOrDefault(Function(p) String.Equals(CStr(p.Attribute("name")), name, StringComparison.OrdinalIgnoreCase))
                Return If(e Is Nothing, Nothing, New ApplicationPool(Manager, e))
            End Get
        End Property
    End Class

    Public Class ApplicationPool
        Private ReadOnly Manager As ServerManager
        Private ReadOnly Element As XElement

        Friend Sub New(manager As ServerManager, element As XElement)
            Me.Manager = manager
            Me.Element = element
        End Sub

        Private Sub SetState(state As String)
            Dim name = CStr(Element.Attribute("name"))
            Manager.Record(Sub(d) d.Root.Elements("applicationPool").FirstOrDefault(Function(p) CStr(p.Attribute("name")) = name)?.SetAttributeValue("state", state))
            Element.SetAttributeValue("state", state)
        End Sub

        Public ReadOnly Property State As ObjectState
            Get
                ' Only Started or Stopped comes back here, read from the stored state text; IIS
                ' can also report Starting, Stopping or Unknown.
                Return If(CStr(Element.Attribute("state")) = "Stopped", ObjectState.Stopped, ObjectState.Started)
            End Get
        End Property

        Public Function Start() As ObjectState
            SetState("Started")
            Return State
        End Function

        Public Function [Stop]() As ObjectState
            SetState("Stopped")
            Return State
        End Function
    End Class

    ''' <summary>An application's Web.config, saved by ServerManager.CommitChanges.</summary>
    Public Class Configuration
        Private ReadOnly FilePath As String
        Private ReadOnly Document As XDocument
        Private Original As String

        Friend Sub New(filePath As String)
            Me.FilePath = filePath
            ' A folder without a Web.config reads as an empty configuration, as IIS gives it.
            Document = If(File.Exists(filePath), XDocument.Load(filePath), New XDocument(New XElement("configuration")))
            Original = Document.ToString()
        End Sub

        ''' <summary>A section under configuration, such as "appSettings"; created when missing.</summary>
        Public Function GetSection(sectionPath As String) As ConfigurationElement
            ' Any section path is accepted, and missing elements are created along it. IIS accepts
            ' only sections declared in its schema, and it merges settings inherited from higher
            ' configuration levels, none of which is read here.
            Dim e As XElement = Document.Root
            For Each part In sectionPath.Split("/"c)
                Dim child = e.Element(part)
                If child Is Nothing Then
                    child = New XElement(part)
                    e.Add(child)
                End If
                e = child
            Next
            Return New ConfigurationElement(e)
        End Function

        Friend Sub Save()
            If Document.ToString() = Original Then Return
            Document.Save(FilePath)
            Original = Document.ToString()
        End Sub
    End Class

    Public Class ConfigurationElement
        Private ReadOnly Element As XElement

        Friend Sub New(element As XElement)
            Me.Element = element
        End Sub

        Public Function GetCollection() As ConfigurationElementCollection
            Return New ConfigurationElementCollection(Element)
        End Function

        ''' <summary>Attribute names match without regard to case; Nothing when absent.</summary>
        Public Function GetAttribute(attributeName As String) As ConfigurationAttribute
            Dim a = Element.Attributes().FirstOrDefault(Function(x) String.Equals(x.Name.LocalName, attributeName, StringComparison.OrdinalIgnoreCase))
            Return If(a Is Nothing, Nothing, New ConfigurationAttribute(a))
        End Function
    End Class

    Public Class ConfigurationElementCollection
        Implements IEnumerable(Of ConfigurationElement)
        Private ReadOnly Element As XElement

        Friend Sub New(element As XElement)
            Me.Element = element
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of ConfigurationElement) Implements IEnumerable(Of ConfigurationElement).GetEnumerator
            ' Only the add children are listed. IIS also applies remove and clear entries,
            ' together with inherited items, when it builds the collection.
            Return Element.Elements("add").Select(Function(e) New ConfigurationElement(e)).GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class ConfigurationAttribute
        Private ReadOnly Attribute As XAttribute

        Friend Sub New(attribute As XAttribute)
            Me.Attribute = attribute
        End Sub

        Public Property Value As Object
            Get
                ' The value is always the attribute's text, whereas IIS returns a value typed by
                ' the schema, such as a Boolean or an integer.
                Return Attribute.Value
            End Get
            Set(value As Object)
                Attribute.Value = If(value Is Nothing, "", value.ToString())
            End Set
        End Property
    End Class

End Namespace
