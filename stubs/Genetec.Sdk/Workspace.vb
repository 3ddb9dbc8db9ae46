' Stand-in for the Genetec host SDK (Genetec.Sdk.Workspace): the client workspace, its component
' list, its active-page monitor, the pages, the config pages, the map builders and the client module.
' The host's part: build a Workspace on an engine, load a Module on it, open pages by page type and
' show the config pages for an entity.
Imports System.ComponentModel
Imports Genetec.Sdk.Entities.Maps
Imports Genetec.Sdk.Workspace.Maps
Imports Genetec.Sdk.Workspace.Monitors
Imports Genetec.Sdk.Workspace.Pages

Namespace Genetec.Sdk.Workspace

    Public Class Workspace
        Public Sub New(sdk As IEngine)
            Me.Sdk = sdk
            Components = New Components.ComponentCollection(Me)
        End Sub
        Public ReadOnly Property Sdk As IEngine
        Public ReadOnly Property Components As Components.ComponentCollection
        Public ReadOnly Property ActiveMonitor As New WorkspaceMonitor()

        ''' <summary>
        ''' Opens the page of a registered descriptor of this page type, when the user may: creates the
        ''' class whose <c>Page</c> attribute names the descriptor, initializes it and makes it the active page.
        ''' </summary>
        Public Function OpenPage(pageType As Guid) As Page
            Dim descriptor = Components.Items.OfType(Of PageDescriptor)().FirstOrDefault(Function(d) d.Type = pageType)
            If descriptor Is Nothing OrElse Not descriptor.HasPrivilege() Then Return Nothing
            Dim pageClass = descriptor.GetType().Assembly.GetTypes().First(
                Function(t) t.GetCustomAttributes(GetType(PageAttribute), False).Cast(Of PageAttribute)().Any(Function(a) a.DescriptorType Is descriptor.GetType()))
            Dim page = CType(Activator.CreateInstance(pageClass), Page)
            page.Name = descriptor.Name
            page.Initialize(Me)
            ActiveMonitor.Activate(page)
            Return page
        End Function

        ''' <summary>Shows the registered config pages for an entity (each decides whether it is visible).</summary>
        Public Sub ShowConfigPages(entity As Guid)
            For Each page In Components.Items.OfType(Of ConfigPage)()
                page.Show(entity)
            Next
        End Sub
    End Class

    ''' <summary>A client module the host loads: Load registers its parts on the workspace.</summary>
    Public MustInherit Class [Module]
        Public ReadOnly Property Workspace As Workspace
        Public Sub Initialize(workspace As Workspace)
            _Workspace = workspace
            Load()
        End Sub
        Public MustOverride Sub Load()
    End Class

End Namespace

Namespace Genetec.Sdk.Workspace.Components

    ''' <summary>A part registered on a workspace.</summary>
    Public MustInherit Class WorkspaceComponent
        Public ReadOnly Property Workspace As Global.Genetec.Sdk.Workspace.Workspace
        Public Sub Initialize(workspace As Global.Genetec.Sdk.Workspace.Workspace)
            _Workspace = workspace
            Initialize()
        End Sub
        Protected Overridable Sub Initialize()
        End Sub
    End Class

    Public Class ComponentCollection
        Private ReadOnly _Workspace As Global.Genetec.Sdk.Workspace.Workspace
        Private ReadOnly _Items As New List(Of Object)
        Friend Sub New(workspace As Global.Genetec.Sdk.Workspace.Workspace)
            _Workspace = workspace
        End Sub
        Public ReadOnly Property Items As IReadOnlyList(Of Object)
            Get
                Return _Items
            End Get
        End Property
        ''' <summary>Adds a component; a component not yet initialized is initialized on this workspace.</summary>
        Public Sub Register(component As Object)
            Dim part = TryCast(component, WorkspaceComponent)
            If part IsNot Nothing AndAlso part.Workspace Is Nothing Then part.Initialize(_Workspace)
            _Items.Add(component)
        End Sub
        Public Sub Unregister(component As Object)
            _Items.Remove(component)
        End Sub
    End Class

    Public MustInherit Class MapLayerBuilder
        Inherits WorkspaceComponent
        Public Overridable ReadOnly Property Name As String
        Public Overridable ReadOnly Property UniqueId As Guid
        Public Overridable Function CreateLayers(context As MapContext) As IList(Of MapLayer)
            Return New List(Of MapLayer)
        End Function
        Public Overridable Function IsSupported(context As MapContext) As Boolean
            Return True
        End Function
    End Class

End Namespace

Namespace Genetec.Sdk.Workspace.Components.MapObjectViewBuilder

    Public MustInherit Class MapObjectViewBuilder
        Inherits WorkspaceComponent
        Public Overridable ReadOnly Property Name As String
        Public Overridable ReadOnly Property UniqueId As Guid
        Public Overridable ReadOnly Property Priority As Integer
        Public Overridable Function CreateViews(mapObjects As IEnumerable(Of MapObject), context As MapContext) As IEnumerable(Of IMapObjectView)
            Return New List(Of IMapObjectView)
        End Function
    End Class

End Namespace

Namespace Genetec.Sdk.Workspace.Maps

    ''' <summary>The map a layer or view is made for.</summary>
    Public Class MapContext
    End Class

    ''' <summary>A view the map shows for a map object.</summary>
    Public Interface IMapObjectView
    End Interface

    ''' <summary>A layer drawn over the map.</summary>
    Public MustInherit Class MapLayer
    End Class

End Namespace

Namespace Genetec.Sdk.Workspace.Monitors

    Public Class ActivePageChangedEventArgs
        Inherits EventArgs
        Public Sub New(oldPage As Page, newPage As Page)
            Me.OldPage = oldPage
            Me.NewPage = newPage
        End Sub
        Public ReadOnly Property OldPage As Page
        Public ReadOnly Property NewPage As Page
    End Class

    ''' <summary>Tracks the workspace's active page.</summary>
    Public Class WorkspaceMonitor
        Private _ActivePage As Page
        Public Event ActivePageChanged(sender As Object, e As ActivePageChangedEventArgs)
        Public Sub Activate(page As Page)
            Dim oldPage = _ActivePage
            _ActivePage = page
            RaiseEvent ActivePageChanged(Me, New ActivePageChangedEventArgs(oldPage, page))
        End Sub
    End Class

End Namespace

Namespace Genetec.Sdk.Workspace.Pages

    <AttributeUsage(AttributeTargets.Class)>
    Public Class PageAttribute
        Inherits Attribute
        Public Sub New(descriptorType As Type)
            Me.DescriptorType = descriptorType
        End Sub
        Public ReadOnly Property DescriptorType As Type
    End Class

    Public MustInherit Class Page
        Inherits Components.WorkspaceComponent
        Public Property Name As String
        Public Property View As System.Windows.UIElement
    End Class

    Public MustInherit Class PageDescriptor
        Inherits Components.WorkspaceComponent
        Protected m_sdk As IEngine
        Public Overridable ReadOnly Property CategoryId As Guid
        Public Overridable ReadOnly Property Name As String
        Public Overridable ReadOnly Property Description As String
        Public Overridable ReadOnly Property Type As Guid
        Public Overridable ReadOnly Property Icon As System.Windows.Media.ImageSource
        Public Overridable ReadOnly Property Thumbnail As System.Windows.Media.ImageSource
        Public Overridable Function HasPrivilege() As Boolean
            Return True
        End Function
        Protected Overrides Sub Initialize()
            m_sdk = Workspace.Sdk
        End Sub
    End Class

    ''' <summary>A tab of the config tool for one entity. The host sets Entity, then activates the page when IsVisible.</summary>
    Public MustInherit Class ConfigPage
        Inherits Components.WorkspaceComponent
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        Public Property IsVisible As Boolean
        Public Property View As System.Windows.UIElement
        Protected Overridable ReadOnly Property Name As String
        Protected Overridable ReadOnly Property EntityType As EntityType
        Protected Overridable WriteOnly Property Entity As Guid
            Set(value As Guid)
            End Set
        End Property

        Friend Sub Show(entity As Guid)
            Me.Entity = entity
            If IsVisible Then Activate()
        End Sub

        Protected Overridable Sub Activate()
        End Sub
        Protected Overridable Sub Deactivate()
        End Sub
        Protected Overridable Sub Save()
        End Sub
        Protected Sub OnPropertyChanged(propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub
    End Class

End Namespace
