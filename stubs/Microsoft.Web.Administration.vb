' Stand-in for Microsoft.Web.Administration (IIS configuration): a ServerManager over an
' applicationHost.config file (ServerManager.ConfigPath) and the web.config files of applications.
' Application pool state is kept in the file; Start and Stop write it at once.
Imports System.IO
Imports System.Xml.Linq

Namespace Microsoft.Web.Administration

    Public Enum ObjectState
        Starting
        Started
        Stopping
        Stopped
        Unknown
    End Enum

    Public Enum ProcessModelIdentityType
        LocalSystem
        LocalService
        NetworkService
        SpecificUser
        ApplicationPoolIdentity
    End Enum

    Public Class ConfigurationElement
        Friend ReadOnly Element As XElement

        Friend Sub New(element As XElement)
            Me.Element = element
        End Sub

        Public Function GetAttributeValue(name As String) As Object
            Return Element.Attribute(name)?.Value
        End Function

        Public Sub SetAttributeValue(name As String, value As Object)
            Element.SetAttributeValue(name, value)
        End Sub

        Public Function GetCollection() As IEnumerable(Of ConfigurationElement)
            Return Element.Elements("add").Select(Function(e) New ConfigurationElement(e)).ToList()
        End Function

        Friend Function Child(name As String) As XElement
            If Element.Element(name) Is Nothing Then Element.Add(New XElement(name))
            Return Element.Element(name)
        End Function
    End Class

    ''' <summary>
    ''' The elements of one kind under a parent, found by a key attribute.
    ''' </summary>
    Public Class ConfigurationElementCollection(Of T As ConfigurationElement)
        Implements IEnumerable(Of T)

        Private ReadOnly Parent As XElement
        Private ReadOnly Name As String
        Private ReadOnly Key As String
        Private ReadOnly Create As Func(Of XElement, T)

        Friend Sub New(parent As XElement, name As String, key As String, create As Func(Of XElement, T))
            Me.Parent = parent
            Me.Name = name
            Me.Key = key
            Me.Create = create
        End Sub

        Default Public ReadOnly Property Item(keyValue As String) As T
            Get
                Dim e As XElement = Parent.Elements(Name).FirstOrDefault(Function(x) String.Equals(CStr(x.Attribute(Key)), keyValue, StringComparison.OrdinalIgnoreCase))
                Return If(e Is Nothing, Nothing, Create(e))
            End Get
        End Property

        Protected Function AddElement(keyValue As String) As T
            Dim e As New XElement(Name, New XAttribute(Key, keyValue))
            Parent.Add(e)
            Return Create(e)
        End Function

        Public Sub Remove(item As T)
            item.Element.Remove()
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
            Return Parent.Elements(Name).Select(Create).GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class ServerManager
        Implements IDisposable

        ''' <summary>
        ''' The applicationHost.config file the manager reads and writes.
        ''' </summary>
        Public Shared Property ConfigPath As String

        Private ReadOnly Document As XDocument
        Private ReadOnly WebConfigs As New List(Of Configuration)

        Public ReadOnly Property ApplicationPools As ApplicationPoolCollection
        Public ReadOnly Property Sites As SiteCollection

        ''' <summary>
        ''' Unlike the real ServerManager, which opens the machine's IIS configuration, this one
        ''' loads the file at ConfigPath. When that file does not exist yet, it starts from an empty
        ''' configuration with no pools or sites, and nothing is written until CommitChanges.
        ''' </summary>
        Public Sub New()
            Document = If(File.Exists(ConfigPath), XDocument.Load(ConfigPath),
                New XDocument(New XElement("configuration", New XElement("system.applicationHost", New XElement("applicationPools"), New XElement("sites")))))
            Dim host As XElement = Document.Root.Element("system.applicationHost")
            ApplicationPools = New ApplicationPoolCollection(host.Element("applicationPools"), Me)
            Sites = New SiteCollection(host.Element("sites"), Me)
        End Sub

        Friend Function OpenWebConfiguration(filePath As String) As Configuration
            Dim config As New Configuration(filePath)
            WebConfigs.Add(config)
            Return config
        End Function

        Public Sub CommitChanges()
            Document.Save(ConfigPath)
            For Each config As Configuration In WebConfigs
                config.Save()
            Next
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class ApplicationPoolCollection
        Inherits ConfigurationElementCollection(Of ApplicationPool)

        Friend Sub New(parent As XElement, server As ServerManager)
            MyBase.New(parent, "add", "name", Function(e) New ApplicationPool(e, server))
        End Sub

        Public Function Add(name As String) As ApplicationPool
            Return AddElement(name)
        End Function
    End Class

    Public Class ApplicationPool
        Inherits ConfigurationElement

        Private ReadOnly Server As ServerManager

        Friend Sub New(element As XElement, server As ServerManager)
            MyBase.New(element)
            Me.Server = server
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return CStr(GetAttributeValue("name"))
            End Get
        End Property

        Public Property AutoStart As Boolean
            Get
                Return CStr(GetAttributeValue("autoStart")) <> "false"
            End Get
            Set(value As Boolean)
                SetAttributeValue("autoStart", value.ToString().ToLowerInvariant())
            End Set
        End Property

        Public Property ManagedRuntimeVersion As String
            Get
                Return CStr(GetAttributeValue("managedRuntimeVersion"))
            End Get
            Set(value As String)
                SetAttributeValue("managedRuntimeVersion", value)
            End Set
        End Property

        ''' <summary>
        ''' These initializers run whenever a pool wrapper is created, so merely looking a pool up
        ''' adds empty processModel and recycling elements to it, and CommitChanges then writes
        ''' them; the real class does not add elements to the file when they are only read.
        ''' </summary>
        Public ReadOnly Property ProcessModel As New ApplicationPoolProcessModel(Child("processModel"))

        Public ReadOnly Property Recycling As New ApplicationPoolRecycling(Child("recycling"))

        ''' <summary>
        ''' A pool that was never started or stopped runs when it starts automatically.
        ''' </summary>
        Public ReadOnly Property State As ObjectState
            Get
                ' IIS reports the live state of the pool's worker process. This stub only reads
                ' the state attribute, and where none was written, as for a new pool with
                ' AutoStart left true, it gives Started with nothing running.
                Dim value As String = CStr(GetAttributeValue("state"))
                If value Is Nothing Then Return If(AutoStart, ObjectState.Started, ObjectState.Stopped)
                Return DirectCast([Enum].Parse(GetType(ObjectState), value), ObjectState)
            End Get
        End Property

        Public Function Start() As ObjectState
            Return SetState(ObjectState.Started)
        End Function

        Public Function [Stop]() As ObjectState
            Return SetState(ObjectState.Stopped)
        End Function

        ''' <summary>
        ''' The real Start and Stop ask IIS to act on the pool at once. Here they only record the
        ''' state, both on this element and directly in the saved file. They give Unknown when the
        ''' file has no pool of that name yet, for example one added but not committed, leaving only
        ''' the in-memory attribute changed.
        ''' </summary>
        Private Function SetState(state As ObjectState) As ObjectState
            SetAttributeValue("state", state.ToString())
            Dim document As XDocument = XDocument.Load(ServerManager.ConfigPath)
            Dim saved As XElement = document.Descendants("applicationPools").Elements("add").FirstOrDefault(Function(e) CStr(e.Attribute("name")) = Name)
            If saved Is Nothing Then Return ObjectState.Unknown
            saved.SetAttributeValue("state", state.ToString())
            document.Save(ServerManager.ConfigPath)
            Return state
        End Function
    End Class

    Public Class ApplicationPoolProcessModel
        Inherits ConfigurationElement

        Friend Sub New(element As XElement)
            MyBase.New(element)
        End Sub

        Public Property IdentityType As ProcessModelIdentityType
            Get
                Return DirectCast([Enum].Parse(GetType(ProcessModelIdentityType), If(CStr(GetAttributeValue("identityType")), "ApplicationPoolIdentity")), ProcessModelIdentityType)
            End Get
            Set(value As ProcessModelIdentityType)
                SetAttributeValue("identityType", value.ToString())
            End Set
        End Property

        Public Property UserName As String
            Get
                Return CStr(GetAttributeValue("userName"))
            End Get
            Set(value As String)
                SetAttributeValue("userName", value)
            End Set
        End Property

        Public Property Password As String
            Get
                Return CStr(GetAttributeValue("password"))
            End Get
            Set(value As String)
                SetAttributeValue("password", value)
            End Set
        End Property
    End Class

    Public Class ApplicationPoolRecycling
        Inherits ConfigurationElement

        Friend Sub New(element As XElement)
            MyBase.New(element)
        End Sub

        Public ReadOnly Property PeriodicRestart As New ApplicationPoolPeriodicRestart(Child("periodicRestart"))
    End Class

    Public Class ApplicationPoolPeriodicRestart
        Inherits ConfigurationElement

        Friend Sub New(element As XElement)
            MyBase.New(element)
        End Sub

        Public ReadOnly Property Schedule As New RecycleTimeCollection(Child("schedule"))

        Public Property Time As TimeSpan
            Get
                Return TimeSpan.Parse(If(CStr(GetAttributeValue("time")), "1.05:00:00"))
            End Get
            Set(value As TimeSpan)
                SetAttributeValue("time", value.ToString())
            End Set
        End Property
    End Class

    Public Class RecycleTimeCollection
        Inherits ConfigurationElement

        Friend Sub New(element As XElement)
            MyBase.New(element)
        End Sub

        Public Sub Add(time As TimeSpan)
            Element.Add(New XElement("add", New XAttribute("value", time.ToString())))
        End Sub
    End Class

    Public Class SiteCollection
        Inherits ConfigurationElementCollection(Of Site)

        Friend Sub New(parent As XElement, server As ServerManager)
            MyBase.New(parent, "site", "name", Function(e) New Site(e, server))
        End Sub

        Public Function Add(name As String, physicalPath As String, port As Integer) As Site
            Dim site As Site = AddElement(name)
            ' The port is kept as a plain site attribute, whereas IIS's Add creates an http
            ' binding for it, so sites here carry no bindings.
            site.SetAttributeValue("port", port)
            site.Applications.Add("/", physicalPath)
            Return site
        End Function
    End Class

    Public Class Site
        Inherits ConfigurationElement

        Friend Sub New(element As XElement, server As ServerManager)
            MyBase.New(element)
            Applications = New ApplicationCollection(element, server)
        End Sub

        Public ReadOnly Property Applications As ApplicationCollection
    End Class

    Public Class ApplicationCollection
        Inherits ConfigurationElementCollection(Of Application)

        Friend Sub New(parent As XElement, server As ServerManager)
            MyBase.New(parent, "application", "path", Function(e) New Application(e, server))
        End Sub

        Public Function Add(path As String, physicalPath As String) As Application
            Dim app As Application = AddElement(path)
            app.Child("virtualDirectory").SetAttributeValue("path", "/")
            app.Child("virtualDirectory").SetAttributeValue("physicalPath", physicalPath)
            Return app
        End Function
    End Class

    Public Class Application
        Inherits ConfigurationElement

        Private ReadOnly Server As ServerManager

        Friend Sub New(element As XElement, server As ServerManager)
            MyBase.New(element)
            Me.Server = server
        End Sub

        Public Property ApplicationPoolName As String
            Get
                Return CStr(GetAttributeValue("applicationPool"))
            End Get
            Set(value As String)
                SetAttributeValue("applicationPool", value)
            End Set
        End Property

        ''' <summary>
        ''' The web.config in the application's physical path, written by CommitChanges.
        ''' </summary>
        Public Function GetWebConfiguration() As Configuration
            Dim physicalPath As String = CStr(Child("virtualDirectory").Attribute("physicalPath"))
            Return Server.OpenWebConfiguration(Path.Combine(physicalPath, "web.config"))
        End Function
    End Class

    Public Class Configuration
        Private ReadOnly FilePath As String
        Private ReadOnly Document As XDocument

        Friend Sub New(filePath As String)
            Me.FilePath = filePath
            Document = If(File.Exists(filePath), XDocument.Load(filePath), New XDocument(New XElement("configuration")))
        End Sub

        ''' <summary>
        ''' The section at a path such as "system.web/authentication", created when missing.
        ''' </summary>
        Public Function GetSection(sectionPath As String) As ConfigurationElement
            Dim element As New ConfigurationElement(Document.Root)
            For Each name As String In sectionPath.Split("/"c)
                element = New ConfigurationElement(element.Child(name))
            Next
            Return element
        End Function

        Friend Sub Save()
            Document.Save(FilePath)
        End Sub
    End Class

End Namespace
