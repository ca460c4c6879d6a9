' Wraps an IIS 7 application pool and its process model for the server-neutral interfaces. Most
' members pass straight through to the library object, and IIS7Manager translates the states
' returned by Start, Stop and Recycle into RunningState. Recycle starts a pool that is not
' running, retrying for up to about fifteen seconds, and recycles only a pool that has already
' started. The process model wrapper is created on first use and then reused.
Imports Microsoft.Web.Administration

Namespace IIS7

    Public Class IIS7ApplicationPool
        Implements IApplicationPool

        ''' <summary>
        ''' Created on the first read of ProcessModel and reused afterwards, so every caller gets
        ''' the same wrapper.
        ''' </summary>
        Private _ProcessModel As IIS7ApplicationPoolProcessModel
        Private ApplicationPool As ApplicationPool

        Public ReadOnly Property Name() As String Implements IApplicationPool.Name
            Get
                Return ApplicationPool.Name
            End Get
        End Property

        ''' <summary>
        ''' Read only here: the flag can be seen but not changed through this interface.
        ''' </summary>
        Public ReadOnly Property Enable32BitMode() As Boolean Implements IApplicationPool.Enable32BitMode
            Get
                Return ApplicationPool.Enable32BitAppOnWin64
            End Get
        End Property

        Public Property ManagedRuntimeVersion() As String Implements IApplicationPool.ManagedRuntimeVersion
            Get
                Return ApplicationPool.ManagedRuntimeVersion
            End Get
            Set(ByVal value As String)
                ApplicationPool.ManagedRuntimeVersion = value
            End Set
        End Property

        Public ReadOnly Property ProcessModel() As IApplicationPoolProcessModel Implements IApplicationPool.ProcessModel
            Get
                If _ProcessModel Is Nothing Then
                    _ProcessModel = New IIS7ApplicationPoolProcessModel(ApplicationPool.ProcessModel)
                End If
                Return _ProcessModel
            End Get
        End Property

        Public Property ManagedPipelineMode() As ManagedPipelineMode Implements IApplicationPool.ManagedPipelineMode
            Get
                Return ApplicationPool.ManagedPipelineMode
            End Get
            Set(ByVal value As ManagedPipelineMode)
                ApplicationPool.ManagedPipelineMode = value
            End Set
        End Property

        ''' <summary>
        ''' Queried from IIS on each read, not cached, which the retry loop in Recycle depends on.
        ''' </summary>
        Public ReadOnly Property State() As RunningState Implements IApplicationPool.State
            Get
                Return IIS7Manager.ConvertObjectStateToRunningState(ApplicationPool.State)
            End Get
        End Property

        Public Function Start() As RunningState Implements IApplicationPool.Start
            Return IIS7Manager.ConvertObjectStateToRunningState(ApplicationPool.Start())
        End Function

        ''' <summary>
        ''' Stops the pool and reports the state that the library's Stop returns.
        ''' </summary>
        Public Function Shutdown() As RunningState Implements IApplicationPool.Shutdown
            Return IIS7Manager.ConvertObjectStateToRunningState(ApplicationPool.Stop())
        End Function

        ''' <summary>
        ''' A started pool is recycled once. In any other state, the method calls Start until the
        ''' pool reports Started or 15 attempts are made, sleeping one second after each attempt
        ''' that leaves it not started. For example, if the third Start succeeds, the loop sleeps
        ''' twice, ends with Attempts at 3 and returns that Start result. If all 15 attempts fail,
        ''' the call returns the last Start result after about 15 seconds without throwing.
        ''' </summary>
        Public Function Recycle() As RunningState Implements IApplicationPool.Recycle
            Dim Result As ObjectState
            Dim Attempts As Long = 0

            If Me.State <> RunningState.Started Then
                Do Until Me.State = RunningState.Started Or Attempts >= 15 'Wait a maximum of 15 seconds for the pool to start
                    Result = ApplicationPool.Start()
                    If Me.State <> RunningState.Started Then
                        ' Blocks the calling thread for the whole wait.
                        Threading.Thread.Sleep(1000)
                        'Wait for a second before trying again
                    End If
                    Attempts += 1
                Loop
            Else
                Result = ApplicationPool.Recycle()
            End If

            ' Reports the state returned by the last Start or by Recycle, which can differ from
            ' State read afterwards.
            Return IIS7Manager.ConvertObjectStateToRunningState(Result)
        End Function

        Public Sub New(ByVal ApplicationPool As ApplicationPool)
            Me.ApplicationPool = ApplicationPool
        End Sub

    End Class

    ''' <summary>
    ''' Maps the process model's identity between the library enum and the project's
    ''' ApplicationPoolProcessModelIdentityType, and passes the user name and password through
    ''' unchanged.
    ''' </summary>
    Public Class IIS7ApplicationPoolProcessModel
        Implements IApplicationPoolProcessModel

        Private _ProcessModel As ApplicationPoolProcessModel

        Public Property IdentityType() As ApplicationPoolProcessModelIdentityType Implements IApplicationPoolProcessModel.IdentityType
            Get
                ' Any library identity not listed below reads as NetworkService, so a pool using
                ' another identity is reported as NetworkService.
                Dim Result As ApplicationPoolProcessModelIdentityType = ApplicationPoolProcessModelIdentityType.NetworkService
                Select Case ProcessModel.IdentityType
                    Case Microsoft.Web.Administration.ProcessModelIdentityType.LocalSystem
                        Result = ApplicationPoolProcessModelIdentityType.LocalSystem
                    Case Microsoft.Web.Administration.ProcessModelIdentityType.LocalService
                        Result = ApplicationPoolProcessModelIdentityType.LocalService
                    Case Microsoft.Web.Administration.ProcessModelIdentityType.NetworkService
                        Result = ApplicationPoolProcessModelIdentityType.NetworkService
                    Case Microsoft.Web.Administration.ProcessModelIdentityType.SpecificUser
                        Result = ApplicationPoolProcessModelIdentityType.SpecificUser
                End Select
                Return Result
            End Get
            Set(ByVal value As ApplicationPoolProcessModelIdentityType)
                ' A value outside these four cases leaves the identity as it was and raises no
                ' error.
                Select Case value
                    Case ApplicationPoolProcessModelIdentityType.LocalSystem
                        ProcessModel.IdentityType = Microsoft.Web.Administration.ProcessModelIdentityType.LocalSystem
                    Case ApplicationPoolProcessModelIdentityType.LocalService
                        ProcessModel.IdentityType = Microsoft.Web.Administration.ProcessModelIdentityType.LocalService
                    Case ApplicationPoolProcessModelIdentityType.NetworkService
                        ProcessModel.IdentityType = Microsoft.Web.Administration.ProcessModelIdentityType.NetworkService
                    Case ApplicationPoolProcessModelIdentityType.SpecificUser
                        ProcessModel.IdentityType = Microsoft.Web.Administration.ProcessModelIdentityType.SpecificUser
                End Select
            End Set
        End Property

        Public Property UserName() As String Implements IApplicationPoolProcessModel.UserName
            Get
                Return ProcessModel.UserName
            End Get
            Set(ByVal value As String)
                ProcessModel.UserName = value
            End Set
        End Property

        Public Property Password() As String Implements IApplicationPoolProcessModel.Password
            Get
                Return ProcessModel.Password
            End Get
            Set(ByVal value As String)
                ProcessModel.Password = value
            End Set
        End Property

        ''' <summary>
        ''' Keeps the library object, so every change made through this wrapper goes straight to it.
        ''' </summary>
        Public Sub New(ByVal ProcessModel As ApplicationPoolProcessModel)
            _ProcessModel = ProcessModel
        End Sub

        Private ReadOnly Property ProcessModel() As ApplicationPoolProcessModel
            Get
                Return _ProcessModel
            End Get
        End Property

    End Class

End Namespace
