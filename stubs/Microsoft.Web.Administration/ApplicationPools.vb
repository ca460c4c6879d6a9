' Stand-in for IIS 7's configuration API (Microsoft.Web.Administration): application pools, as
' the add elements of system.applicationHost/applicationPools, and the enums with IIS 7's values.

Public Enum ObjectState
    Starting = 0
    Started = 1
    Stopping = 2
    Stopped = 3
    Unknown = 4
End Enum

Public Enum ProcessModelIdentityType
    LocalSystem = 0
    LocalService = 1
    NetworkService = 2
    SpecificUser = 3
    ApplicationPoolIdentity = 4
End Enum

Public Enum ManagedPipelineMode
    Integrated = 0
    Classic = 1
End Enum

Public Class ApplicationPoolCollection
    Inherits ConfigurationElementCollectionBase(Of ApplicationPool)

    Friend Sub New(ByVal Parent As XElement)
        MyBase.New(Parent, "add", "name")
    End Sub

    Protected Overrides Function Wrap(ByVal Item As XElement) As ApplicationPool
        Return New ApplicationPool(Item)
    End Function

    Public Function Add(ByVal Name As String) As ApplicationPool
        RefuseDuplicate(Name)
        Return AddElement(<add name=<%= Name %>/>)
    End Function

End Class

''' <summary>
''' What a pool doesn't set it reads from applicationPoolDefaults; what neither sets, as IIS's
''' defaults: 64-bit, Integrated, ApplicationPoolIdentity.
''' </summary>
Public Class ApplicationPool
    Inherits ConfigurationElement

    Friend Sub New(ByVal Element As XElement)
        MyBase.New(Element, Element.Parent.Elements("applicationPoolDefaults"))
    End Sub

    Public ReadOnly Property Name() As String
        Get
            Return CStr(Me("name"))
        End Get
    End Property

    ''' <summary>
    ''' This property is read-only in this stub, unlike Microsoft.Web.Administration, where it can
    ''' also be set.
    ''' </summary>
    Public ReadOnly Property Enable32BitAppOnWin64() As Boolean
        Get
            Return CBool(If(Me("enable32BitAppOnWin64"), False))
        End Get
    End Property

    Public Property ManagedRuntimeVersion() As String
        Get
            Return CStr(Me("managedRuntimeVersion"))
        End Get
        Set(ByVal value As String)
            Me("managedRuntimeVersion") = value
        End Set
    End Property

    Public Property ManagedPipelineMode() As ManagedPipelineMode
        Get
            Return CType([Enum].Parse(GetType(ManagedPipelineMode), CStr(If(Me("managedPipelineMode"), "Integrated")), True), ManagedPipelineMode)
        End Get
        Set(ByVal value As ManagedPipelineMode)
            Me("managedPipelineMode") = value.ToString()
        End Set
    End Property

    Public ReadOnly Property ProcessModel() As ApplicationPoolProcessModel
        Get
            Return New ApplicationPoolProcessModel(Child("processModel"), OuterChildren("processModel"))
        End Get
    End Property

    ''' <summary>
    ''' State is not asked of a running server. It comes from autoStart or from a Start or Stop made
    ''' earlier in this process.
    ''' </summary>
    Public ReadOnly Property State() As ObjectState
        Get
            Return RunState("autoStart")
        End Get
    End Property

    ''' <summary>
    ''' Start and Stop only record the state within this process, unlike
    ''' Microsoft.Web.Administration, which asks the server to start or stop the pool.
    ''' </summary>
    Public Function Start() As ObjectState
        RunState("autoStart") = ObjectState.Started
        Return State
    End Function

    Public Function [Stop]() As ObjectState
        RunState("autoStart") = ObjectState.Stopped
        Return State
    End Function

    ''' <summary>
    ''' A recycled pool keeps its state.
    ''' </summary>
    Public Function Recycle() As ObjectState
        ' This stub only returns the state, unlike Microsoft.Web.Administration, which recycles
        ' the pool's worker processes.
        Return State
    End Function

End Class

Public Class ApplicationPoolProcessModel
    Inherits ConfigurationElement

    Friend Sub New(ByVal Element As XElement, ByVal Outer As IEnumerable(Of XElement))
        MyBase.New(Element, Outer)
    End Sub


    Public Property IdentityType() As ProcessModelIdentityType
        Get
            Return CType([Enum].Parse(GetType(ProcessModelIdentityType), CStr(If(Me("identityType"), "ApplicationPoolIdentity")), True), ProcessModelIdentityType)
        End Get
        Set(ByVal value As ProcessModelIdentityType)
            Me("identityType") = value.ToString()
        End Set
    End Property

    Public Property UserName() As String
        Get
            Return CStr(Me("userName"))
        End Get
        Set(ByVal value As String)
            Me("userName") = value
        End Set
    End Property

    Public Property Password() As String
        Get
            Return CStr(Me("password"))
        End Get
        Set(ByVal value As String)
            Me("password") = value
        End Set
    End Property

End Class
