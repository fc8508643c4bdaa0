' Stand-in for the Office tools runtime (Microsoft.Office.Tools, Microsoft.Office.Tools.Excel and
' Microsoft.VisualStudio.Tools.Applications.Runtime), the real library cannot be had here.

' The host program prints the cells it shows from the workbook's own store.
<Assembly: System.Runtime.CompilerServices.InternalsVisibleTo("Host")>

Namespace Microsoft.VisualStudio.Tools.Applications.Runtime

    <AttributeUsage(AttributeTargets.Class)>
    Public NotInheritable Class StartupObjectAttribute
        Inherits Attribute

        Public Sub New(ByVal startupIndex As Integer)
        End Sub
    End Class

    Public Interface IHostItemProvider
    End Interface

End Namespace

Namespace Microsoft.Office.Tools

    Public MustInherit Class Factory
    End Class

    Public Interface ICachedDataProvider
        ReadOnly Property IsCacheInitialized As Boolean
        Sub FillCachedData(ByVal hostItem As Object)
        Sub StartCaching(ByVal hostItem As Object, ByVal memberName As String)
        Sub StopCaching(ByVal hostItem As Object, ByVal memberName As String)
        Function IsCached(ByVal hostItem As Object, ByVal memberName As String) As Boolean
        Function NeedsFill(ByVal hostItem As Object, ByVal memberName As String) As Boolean
    End Interface

    Public Class CustomTaskPaneCollection
        Implements IDisposable

        Public Sub BeginInit()
        End Sub

        Public Sub EndInit()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class SmartTagCollection
        Implements IDisposable

        Public Sub BeginInit()
        End Sub

        Public Sub EndInit()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>
    ''' Base of an add-in. The runtime calls Initialize, InitializeDataBindings, makes every ribbon
    ''' class of the add-in's assembly, then FinishInitialization (which raises Startup); at the end
    ''' OnShutdown (which raises Shutdown).
    ''' </summary>
    Public MustInherit Class AddInBase
        Private ReadOnly HostFactory As Factory

        Public Event Startup As EventHandler
        Public Event Shutdown As EventHandler

        Protected Sub New(ByVal factory As Factory, ByVal serviceProvider As IServiceProvider, ByVal primaryCookie As String, ByVal identifier As String)
            HostFactory = factory
        End Sub

        ''' <summary>No cached data here: always Nothing.</summary>
        Public ReadOnly Property DataHost As ICachedDataProvider
            Get
                Return Nothing
            End Get
        End Property

        Protected Overridable Sub Initialize()
        End Sub

        Protected Overridable Sub InitializeDataBindings()
        End Sub

        Protected Overridable Sub FinishInitialization()
            OnStartup()
        End Sub

        Protected Overridable Sub OnShutdown()
            RaiseEvent Shutdown(Me, EventArgs.Empty)
        End Sub

        Protected Sub OnStartup()
            RaiseEvent Startup(Me, EventArgs.Empty)
        End Sub

        Public Sub BeginInit()
        End Sub

        Public Sub EndInit()
        End Sub

        ''' <summary>The host's Application for the cookie "Application".</summary>
        Protected Function GetHostItem(Of T As Class)(ByVal type As Type, ByVal cookie As String) As T
            Return TryCast(CObj(CType(HostFactory, Excel.ApplicationFactory).Application), T)
        End Function

        Friend Sub Start()
            Initialize()
            InitializeDataBindings()
            For Each t As Type In Me.GetType().Assembly.GetTypes()
                If t.IsSubclassOf(GetType(Ribbon.RibbonBase)) AndAlso Not t.IsAbstract Then
                    CType(Activator.CreateInstance(t, True), Ribbon.RibbonBase).OnLoad()
                End If
            Next
            FinishInitialization()
        End Sub

        Friend Sub Unload()
            OnShutdown()
        End Sub
    End Class

    ''' <summary>
    ''' Starts an add-in as the Office tools runtime does, in a stand-in Excel of its own (Version
    ''' "14.0", UserName the login name, the built-in command bars). The host program and the tests
    ''' start the add-in through this: New AddInHost(GetType(ThisAddIn)) ... Shutdown().
    ''' </summary>
    Public NotInheritable Class AddInHost
        Public ReadOnly Property Application As New Interop.Excel.Application
        Public ReadOnly Property Factory As Excel.ApplicationFactory
        Public ReadOnly Property AddIn As AddInBase

        ''' <summary>Makes the add-in with New(factory, Nothing) and runs it up to Startup.</summary>
        Public Sub New(ByVal addInType As Type)
            Factory = New Excel.ApplicationFactory(Application)
            Try
                AddIn = CType(Activator.CreateInstance(addInType, Factory, Nothing), AddInBase)
            Catch ex As System.Reflection.TargetInvocationException
                Throw ex.InnerException
            End Try
            AddIn.Start()
        End Sub

        ''' <summary>The ribbons the add-in's assembly made, in creation order.</summary>
        Public ReadOnly Property Ribbons As IList(Of Ribbon.RibbonBase)
            Get
                Return Factory.GetRibbonFactory().Ribbons
            End Get
        End Property

        ''' <summary>Shuts the add-in down (OnShutdown, which raises Shutdown).</summary>
        Public Sub Shutdown()
            AddIn.Unload()
        End Sub
    End Class

End Namespace

Namespace Microsoft.Office.Tools.Excel

    Public Class ApplicationFactory
        Inherits Factory
        Friend ReadOnly Application As Interop.Excel.Application
        Private ReadOnly Ribbons As New Ribbon.RibbonFactory

        Friend Sub New(ByVal application As Interop.Excel.Application)
            Me.Application = application
        End Sub

        Public Function CreateCustomTaskPaneCollection(ByVal serviceProvider As IServiceProvider, ByVal hostItemProvider As Microsoft.VisualStudio.Tools.Applications.Runtime.IHostItemProvider,
                                                       ByVal primaryCookie As String, ByVal identifier As String, ByVal containerComponent As Object) As CustomTaskPaneCollection
            Return New CustomTaskPaneCollection
        End Function

        Public Function CreateSmartTagCollection(ByVal serviceProvider As IServiceProvider, ByVal hostItemProvider As Microsoft.VisualStudio.Tools.Applications.Runtime.IHostItemProvider,
                                                 ByVal primaryCookie As String, ByVal identifier As String, ByVal containerComponent As Object) As SmartTagCollection
            Return New SmartTagCollection
        End Function

        ''' <summary>One ribbon factory per application factory: every ribbon of the add-in is made with it.</summary>
        Public Function GetRibbonFactory() As Ribbon.RibbonFactory
            Return Ribbons
        End Function
    End Class

End Namespace
