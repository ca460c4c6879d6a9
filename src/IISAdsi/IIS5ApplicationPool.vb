' Presents one fixed application pool for IIS5 through the shared pool interface. Its name is
' "DefaultAppPool", 32-bit mode reads as on, pipeline mode is Classic and the runtime version is
' empty, and setters store nothing. State, Start, Shutdown and Recycle do not touch the server and
' always return Unknown.
Namespace IISAdsi
Public Class IIS5ApplicationPool
    Implements IApplicationPool

    Public ReadOnly Property Name() As String Implements IApplicationPool.Name
        Get
            Return "DefaultAppPool"
        End Get
    End Property

    Public ReadOnly Property Enable32BitMode() As Boolean Implements IApplicationPool.Enable32BitMode
        Get
            Return True
        End Get
    End Property

    Public Property ManagedRuntimeVersion() As String Implements IApplicationPool.ManagedRuntimeVersion
        Get
            Return String.Empty
        End Get
        Set(ByVal value As String)

        End Set
    End Property

    ''' <summary>
    ''' One process model object per pool instance, created with the pool and returned on every
    ''' read.
    ''' </summary>
    Private _ProcessModel As IIS5ApplicationPoolProcessModel = New IIS5ApplicationPoolProcessModel

    Public ReadOnly Property ProcessModel() As IApplicationPoolProcessModel Implements IApplicationPool.ProcessModel
        Get
            Return _ProcessModel
        End Get
    End Property

    ''' <summary>
    ''' Always reads Classic, so setting Integrated and reading back still gives Classic.
    ''' </summary>
    Public Property ManagedPipelineMode() As CylaTia.Administration.Web.Servers.ManagedPipelineMode Implements IApplicationPool.ManagedPipelineMode
        Get
            Return CylaTia.Administration.Web.Servers.ManagedPipelineMode.Classic
        End Get
        Set(ByVal value As CylaTia.Administration.Web.Servers.ManagedPipelineMode)

        End Set
    End Property

    Public ReadOnly Property State() As RunningState Implements IApplicationPool.State
        Get
            Return RunningState.Unknown
        End Get
    End Property

    Public Function Start() As RunningState Implements IApplicationPool.Start
        Return RunningState.Unknown
    End Function

    Public Function Shutdown() As RunningState Implements IApplicationPool.Shutdown
        Return RunningState.Unknown
    End Function

    Public Function Recycle() As RunningState Implements IApplicationPool.Recycle
        Return RunningState.Unknown
    End Function

End Class
End Namespace
