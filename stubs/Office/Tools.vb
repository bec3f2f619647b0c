' Stand-in for the VSTO runtime (Microsoft.Office.Tools and its Word and Ribbon parts): the add-in
' base class, the factories, a ribbon that holds its tabs, groups and buttons, and AddInLoader, which
' loads an add-in into a host the way the runtime does. Only what Links2's designer files call.
Imports System.ComponentModel
Imports System.Reflection

Namespace Microsoft.VisualStudio.Tools.Applications.Runtime
    ''' <summary>Marks the add-in's startup class.</summary>
    <AttributeUsage(AttributeTargets.Class)>
    Public NotInheritable Class StartupObjectAttribute
        Inherits Attribute

        Public Sub New(index As Integer)
        End Sub
    End Class
End Namespace

Namespace Microsoft.Office.Tools

    ''' <summary>The document data cache of a host item; this host has none.</summary>
    Public Interface ICachedDataHost
        ReadOnly Property IsCacheInitialized As Boolean
        Sub FillCachedData(hostItem As Object)
        Sub StartCaching(hostItem As Object, memberName As String)
        Sub StopCaching(hostItem As Object, memberName As String)
        Function IsCached(hostItem As Object, memberName As String) As Boolean
        Function NeedsFill(hostItem As Object, memberName As String) As Boolean
    End Interface

    Public MustInherit Class AddInBase
        Implements ISupportInitialize

        Private ReadOnly HostServices As IServiceProvider

        Public Event Startup As EventHandler
        Public Event Shutdown As EventHandler

        ''' <summary>
        ''' Only the service provider is kept; the factory, cookie and identifier are dropped, so
        ''' GetHostItem looks the host up by type alone and ignores its cookie.
        ''' </summary>
        Protected Sub New(factory As Object, serviceProvider As IServiceProvider, primaryCookie As String, identifier As String)
            HostServices = serviceProvider
        End Sub

        Protected ReadOnly Property DataHost As ICachedDataHost = Nothing

        Protected Overridable Sub Initialize()
        End Sub

        Protected Overridable Sub InitializeDataBindings()
        End Sub

        Protected Overridable Sub FinishInitialization()
        End Sub

        Protected Overridable Sub OnStartup()
            RaiseEvent Startup(Me, EventArgs.Empty)
        End Sub

        Protected Overridable Sub OnShutdown()
            RaiseEvent Shutdown(Me, EventArgs.Empty)
        End Sub

        ''' <summary>The host's object for the type, such as Word's Application.</summary>
        Protected Function GetHostItem(Of T)(type As Type, cookie As String) As T
            Return DirectCast(HostServices.GetService(type), T)
        End Function

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub

        Friend Sub Start()
            Initialize()
            InitializeDataBindings()
            FinishInitialization()
        End Sub

        Friend Sub [Stop]()
            OnShutdown()
        End Sub
    End Class

    ''' <summary>The add-in's task panes; this host shows none.</summary>
    Public Class CustomTaskPaneCollection
        Inherits Component
        Implements ISupportInitialize

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    ''' <summary>The add-in's smart tags; this host shows none.</summary>
    Public Class SmartTagCollection
        Inherits Component
        Implements ISupportInitialize

        Public Sub BeginInit() Implements ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ISupportInitialize.EndInit
        End Sub
    End Class

    ''' <summary>Loads an add-in into a host as the VSTO runtime does, and unloads it.</summary>
    Public NotInheritable Class AddInLoader
        Private Sub New(addIn As AddInBase, ribbons As IEnumerable(Of Ribbon.RibbonBase))
            Me.AddIn = addIn
            Me.Ribbons = ribbons.ToList()
        End Sub

        Public ReadOnly Property AddIn As AddInBase
        Public ReadOnly Property Ribbons As IReadOnlyList(Of Ribbon.RibbonBase)

        ''' <summary>
        ''' Makes the add-in's startup class with a service provider that serves the host, starts it,
        ''' then makes each of its ribbons once and raises their Load.
        ''' </summary>
        Public Shared Function Load(addInAssembly As Assembly, host As Object) As AddInLoader
            Dim factory As New Word.ApplicationFactory()
            Dim startup As Type = addInAssembly.GetTypes().First(Function(t) t.IsDefined(GetType(Global.Microsoft.VisualStudio.Tools.Applications.Runtime.StartupObjectAttribute), False))
            Dim addIn = DirectCast(Activator.CreateInstance(startup, factory, New HostServiceProvider(host)), AddInBase)
            addIn.Start()
            For Each t In addInAssembly.GetTypes().Where(Function(c) c.IsSubclassOf(GetType(Ribbon.RibbonBase)) AndAlso Not c.IsAbstract)
                Activator.CreateInstance(t)
            Next
            Dim ribbons = factory.GetRibbonFactory().Ribbons
            ribbons.ForEach(Sub(r) r.RaiseLoad())
            Return New AddInLoader(addIn, ribbons)
        End Function

        Public Sub Unload()
            AddIn.Stop()
        End Sub

        Private NotInheritable Class HostServiceProvider
            Implements IServiceProvider

            Private ReadOnly Host As Object

            Public Sub New(host As Object)
                Me.Host = host
            End Sub

            Public Function GetService(serviceType As Type) As Object Implements IServiceProvider.GetService
                Return If(serviceType.IsInstanceOfType(Host), Host, Nothing)
            End Function
        End Class
    End Class

End Namespace

Namespace Microsoft.Office.Tools.Word
    Public Class ApplicationFactory
        Private ReadOnly RibbonFactory As New Ribbon.RibbonFactory()

        Public Function GetRibbonFactory() As Ribbon.RibbonFactory
            Return RibbonFactory
        End Function

        Public Function CreateCustomTaskPaneCollection(host As Object, hostItem As Object, primaryCookie As String, identifier As String, container As Object) As CustomTaskPaneCollection
            Return New CustomTaskPaneCollection()
        End Function

        Public Function CreateSmartTagCollection(host As Object, hostItem As Object, primaryCookie As String, identifier As String, container As Object) As SmartTagCollection
            Return New SmartTagCollection()
        End Function
    End Class
End Namespace

Namespace Microsoft.Office.Tools.Ribbon

    Public Enum RibbonControlIdType
        Custom = 0
        Office = 1
    End Enum

    Public Class RibbonControlId
        Public Property ControlIdType As RibbonControlIdType
    End Class

    Public Class RibbonControlEventArgs
        Inherits EventArgs
    End Class

    Public Class RibbonUIEventArgs
        Inherits EventArgs
    End Class

    ''' <summary>Makes the ribbon's parts, and holds the ribbons made with it.</summary>
    Public Class RibbonFactory
        Friend ReadOnly Ribbons As New List(Of RibbonBase)()

        Public Function CreateRibbonTab() As RibbonTab
            Return New RibbonTab()
        End Function

        Public Function CreateRibbonGroup() As RibbonGroup
            Return New RibbonGroup()
        End Function

        Public Function CreateRibbonButton() As RibbonButton
            Return New RibbonButton()
        End Function
    End Class

    ''' <summary>A part of the ribbon. Office lays the ribbon out itself, so the layout calls do nothing.</summary>
    Public MustInherit Class RibbonComponent
        Inherits Component

        Public Property Name As String
        Public Property Label As String

        Public Sub SuspendLayout()
        End Sub

        Public Sub ResumeLayout(performLayout As Boolean)
        End Sub

        Public Sub PerformLayout()
        End Sub
    End Class

    Public MustInherit Class RibbonBase
        Inherits RibbonComponent

        Public Event Load(sender As Object, e As RibbonUIEventArgs)

        Protected Sub New(factory As RibbonFactory)
            Me.Factory = factory
            factory.Ribbons.Add(Me)
        End Sub

        Public ReadOnly Property Factory As RibbonFactory
        Public ReadOnly Property Tabs As New List(Of RibbonTab)()
        Public Property RibbonType As String

        Friend Sub RaiseLoad()
            RaiseEvent Load(Me, New RibbonUIEventArgs())
        End Sub
    End Class

    Public MustInherit Class RibbonCollectionBase
        Private ReadOnly Factory As RibbonFactory

        Protected Sub New(factory As RibbonFactory)
            Me.Factory = factory
        End Sub

        Protected Function GetRibbon(Of T As RibbonBase)() As T
            Return Factory.Ribbons.OfType(Of T)().FirstOrDefault()
        End Function
    End Class

    Public Class RibbonTab
        Inherits RibbonComponent

        Public ReadOnly Property ControlId As New RibbonControlId()
        Public ReadOnly Property Groups As New List(Of RibbonGroup)()
    End Class

    Public Class RibbonGroup
        Inherits RibbonComponent

        Public ReadOnly Property Items As New List(Of RibbonComponent)()
    End Class

    Public Class RibbonButton
        Inherits RibbonComponent

        Public Event Click(sender As Object, e As RibbonControlEventArgs)

        Public Property ControlSize As Core.RibbonControlSize
        Public Property Image As Image
        Public Property OfficeImageId As String
        Public Property ShowImage As Boolean

        ''' <summary>Raises Click, as Office does when the button is clicked.</summary>
        Public Sub PerformClick()
            RaiseEvent Click(Me, New RibbonControlEventArgs())
        End Sub
    End Class

End Namespace
