' Stand-in for the VSTO runtime: the add-in base class, its factory, the task pane collection and
' the startup attribute, with only the members the add-in's generated code calls. IStartup is how
' the stand-in host drives an add-in as Office would.
Imports Microsoft.Office.Core
Imports Microsoft.VisualStudio.Tools.Applications.Runtime

Namespace Microsoft.VisualStudio.Tools.Applications.Runtime

    ''' <summary>Marks the class the host constructs when it loads the add-in.</summary>
    <AttributeUsage(AttributeTargets.Class)>
    Public NotInheritable Class StartupObjectAttribute
        Inherits Attribute

        Public Sub New(ByVal number As Integer)
        End Sub
    End Class

    ''' <summary>The calls the host makes on a loaded add-in, in this order.</summary>
    Public Interface IStartup
        Sub Initialize()
        Sub InitializeDataBindings()
        Sub FinishInitialization()
        Function CreateRibbonExtensibilityObject() As IRibbonExtensibility
        Sub Shutdown()
    End Interface

    ''' <summary>Cached data of a document; the stand-in hands none, so DataHost is Nothing.</summary>
    Public Interface ICachedDataHost
        ReadOnly Property IsCacheInitialized As Boolean
        Sub FillCachedData(ByVal hostItem As Object)
        Sub StartCaching(ByVal hostItem As Object, ByVal memberName As String)
        Sub StopCaching(ByVal hostItem As Object, ByVal memberName As String)
        Function IsCached(ByVal hostItem As Object, ByVal memberName As String) As Boolean
        Function NeedsFill(ByVal hostItem As Object, ByVal memberName As String) As Boolean
    End Interface

End Namespace

Namespace Microsoft.Office.Tools

    Public Class Factory
        Public Function CreateCustomTaskPaneCollection(ByVal hostItemProvider As Object, ByVal primaryCookie As Object, ByVal identifier As String, ByVal name As String, ByVal addIn As Object) As CustomTaskPaneCollection
            Return New CustomTaskPaneCollection
        End Function
    End Class

    ''' <summary>Holds no panes: the stand-in host draws none.</summary>
    Public Class CustomTaskPaneCollection
        Implements IDisposable, ComponentModel.ISupportInitialize

        Public Sub BeginInit() Implements ComponentModel.ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ComponentModel.ISupportInitialize.EndInit
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public MustInherit Class AddInBase
        Implements IStartup, ComponentModel.ISupportInitialize

        Private ReadOnly services As IServiceProvider

        Public Event Startup As EventHandler
        Public Event Shutdown As EventHandler

        Protected Sub New(ByVal factory As Factory, ByVal serviceProvider As IServiceProvider, ByVal primaryCookie As String, ByVal identifier As String)
            services = serviceProvider
        End Sub

        Protected ReadOnly Property DataHost As ICachedDataHost
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>Asks the host for one of its objects, such as PowerPoint's Application.</summary>
        Protected Function GetHostItem(Of T)(ByVal type As Type, ByVal name As String) As T
            Return CType(services.GetService(type), T)
        End Function

        Protected Overridable Sub Initialize()
        End Sub

        Protected Overridable Sub InitializeDataBindings()
        End Sub

        Protected Overridable Sub FinishInitialization()
        End Sub

        Protected Overridable Function CreateRibbonExtensibilityObject() As IRibbonExtensibility
            Return Nothing
        End Function

        Protected Overridable Sub OnStartup()
            RaiseEvent Startup(Me, EventArgs.Empty)
        End Sub

        Protected Overridable Sub OnShutdown()
            RaiseEvent Shutdown(Me, EventArgs.Empty)
        End Sub

        Public Sub BeginInit() Implements ComponentModel.ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements ComponentModel.ISupportInitialize.EndInit
        End Sub

        Private Sub StartupInitialize() Implements IStartup.Initialize
            Initialize()
        End Sub

        Private Sub StartupInitializeDataBindings() Implements IStartup.InitializeDataBindings
            InitializeDataBindings()
        End Sub

        Private Sub StartupFinishInitialization() Implements IStartup.FinishInitialization
            FinishInitialization()
        End Sub

        Private Function StartupCreateRibbon() As IRibbonExtensibility Implements IStartup.CreateRibbonExtensibilityObject
            Return CreateRibbonExtensibilityObject()
        End Function

        Private Sub StartupShutdown() Implements IStartup.Shutdown
            OnShutdown()
        End Sub
    End Class

End Namespace
