''' <summary>
''' Pipeline modes, and an application pool with an editable runtime version and pipeline mode, a
''' process model, and start, shutdown and recycle calls that each return a RunningState.
''' </summary>
Public Enum ManagedPipelineMode
    Integrated
    Classic
End Enum

Public Interface IApplicationPool

    ReadOnly Property Name() As String
    ReadOnly Property Enable32BitMode() As Boolean
    Property ManagedRuntimeVersion() As String
    ReadOnly Property ProcessModel() As IApplicationPoolProcessModel
    Property ManagedPipelineMode As ManagedPipelineMode
    ReadOnly Property State() As RunningState
    Function [Start]() As RunningState
    Function Shutdown() As RunningState
    Function Recycle() As RunningState

End Interface
