' Wraps an IIS 6 application pool node in the metabase, and its process model, behind the pool
' interface. Most members read or write the entry's property cache, which the manager commits
' later. Start, Shutdown and Recycle instead invoke ADSI methods on the server at once and read
' the state back. The managed runtime version is not a pool property here. It is inferred from the
' .aspx script map of applications that use the pool, and setting it rewrites the script maps of
' every such application on every site, reached through the server manager.
Imports System.DirectoryServices
Imports System.Text.RegularExpressions

Namespace IISAdsi

    Public Class IIS6ApplicationPool

        Implements IApplicationPool


        Public ReadOnly Property Name() As String Implements IApplicationPool.Name
            Get
                Return ApplicationPool.Name
            End Get
        End Property

        ''' <summary>
        ''' In a 32-bit process (IntPtr.Size is 4) this is True without reading the metabase; in a
        ''' 64-bit process it is the pool's Enable32BitAppOnWin64 flag.
        ''' </summary>
        Public ReadOnly Property Enable32BitMode() As Boolean Implements IApplicationPool.Enable32BitMode
            Get
                Dim Enable32BitAppOnWin64 As Boolean

                Dim Result As Boolean = (IntPtr.Size = 4)

                Enable32BitAppOnWin64 = False

                If Not Result Then
                    ' Late-bound conversion from the property's Object value to Boolean.
                    Enable32BitAppOnWin64 = ApplicationPool.Properties("Enable32BitAppOnWin64").Value
                End If

                Return Result Or Enable32BitAppOnWin64
            End Get
        End Property

        Private _ManagedRuntimeVersion As String = Nothing
        ''' <summary>
        ''' Inferred on first read and then cached. An empty result, meaning no .aspx map was found,
        ''' is cached too, since only Nothing triggers a new scan.
        ''' </summary>
        Public Property ManagedRuntimeVersion() As String Implements IApplicationPool.ManagedRuntimeVersion
            Get
                If _ManagedRuntimeVersion Is Nothing Then
                    _ManagedRuntimeVersion = DetermineManagedRuntimeVersion()
                End If
                Return _ManagedRuntimeVersion
            End Get
            Set(ByVal value As String)
                ' The reverse of DetermineManagedRuntimeVersion: each script map of this pool's
                ' applications that runs from a framework version folder moves to the folder of
                ' that version. The manager's CommitChanges writes them.
                Dim Folder As String = If(value = "v2.0", "v2.0.50727", "v4.0.30319")

                ' Any value other than exactly "v2.0", Nothing included, selects the v4.0.30319
                ' folder. Only applications whose pool name equals this pool's name are touched.
                For Each Site As IWebSite In Server.Sites.Values
                    For Each Application As IApplication In Site.Applications.Values
                        If (Application.ApplicationPoolName = Name) Then
                            For Each Map As ScriptMap In Application.ScriptMaps
                                ' Example: with value "v4.0",
                                ' ...\Framework64\v2.0.50727\aspnet_isapi.dll becomes
                                ' ...\Framework64\v4.0.30319\aspnet_isapi.dll. The lookahead keeps
                                ' the separator after the version, and a path with no Framework or
                                ' Framework64 version segment is left as it was.
                                Map.ScriptProcessor = New IO.FileInfo(Regex.Replace(Map.ScriptProcessor.FullName, "([\\/]Framework(64)?[\\/])v\d+\.\d+\.\d+(?=[\\/])", "${1}" & Folder, RegexOptions.IgnoreCase))
                            Next
                        End If
                    Next
                Next

                ' Stored so that later reads return the set value without scanning the script maps
                ' again.
                _ManagedRuntimeVersion = value
            End Set
        End Property

        ''' <summary>
        ''' Returns at the first .aspx map of the first application in the pool. The result is
        ''' "v2.0" if that map's processor path contains "v2.0", and "v4.0" for any other path, e.g.
        ''' ...\v4.0.30319\aspnet_isapi.dll. With no such map in any application of the pool, the
        ''' result is the empty string.
        ''' </summary>
        Private Function DetermineManagedRuntimeVersion() As String
            Dim Version As String = String.Empty


            For Each Site As IWebSite In Server.Sites.Values
                For Each Application As IApplication In Site.Applications.Values
                    If (Application.ApplicationPoolName = Name) Then
                        For Each Map As ScriptMap In Application.ScriptMaps
                            If (Map.Extension = ".aspx") Then
                                If (Map.ScriptProcessor.FullName.Contains("v2.0")) Then
                                    Version = "v2.0"
                                Else
                                    Version = "v4.0"
                                End If
                                Return Version
                            End If
                        Next
                    End If
                Next
            Next

            Return Version
        End Function

        ''' <summary>
        ''' Built on first read over the same directory entry as the pool, so identity changes are
        ''' written when the pool entry is committed.
        ''' </summary>
        Private _ProcessModel As IIS6ApplicationPoolProcessModel

        Public ReadOnly Property ProcessModel() As IApplicationPoolProcessModel Implements IApplicationPool.ProcessModel
            Get
                If _ProcessModel Is Nothing Then
                    _ProcessModel = New IIS6ApplicationPoolProcessModel(ApplicationPool)
                End If
                Return _ProcessModel
            End Get
        End Property

        ''' <summary>
        ''' Reads always report Classic for pools on this server.
        ''' </summary>
        Public Property ManagedPipelineMode() As ManagedPipelineMode Implements IApplicationPool.ManagedPipelineMode
            Get
                Return Servers.ManagedPipelineMode.Classic
            End Get
            Set(ByVal value As ManagedPipelineMode)

            End Set
        End Property

        Public ReadOnly Property State() As RunningState Implements IApplicationPool.State
            Get
                ' The raw AppPoolState code is turned into a RunningState by the manager's shared
                ' helper.
                Return IISAdsiManager.ConvertMetabaseStateToRunningState(ApplicationPool.Properties("AppPoolState").Value)
            End Get
        End Property

        Public Function Start() As RunningState Implements IApplicationPool.Start
            ' Invoke runs the ADSI method on the server immediately; it does not wait for
            ' CommitChanges.
            ApplicationPool.Invoke("start")
            Return State
        End Function

        Public Function Shutdown() As RunningState Implements IApplicationPool.Shutdown
            ApplicationPool.Invoke("stop")
            Return State
        End Function

        ''' <summary>
        ''' Recycling is a stop followed by a start, so the pool is down between the two calls. If
        ''' the start fails, the pool stays stopped.
        ''' </summary>
        Public Function Recycle() As RunningState Implements IApplicationPool.Recycle
            ApplicationPool.Invoke("stop")
            ApplicationPool.Invoke("start")

            Return State
        End Function

        ''' <summary>
        ''' The server manager is kept so that the runtime-version members can walk every site and
        ''' application.
        ''' </summary>
        Public Sub New(ByVal ApplicationPool As DirectoryEntry, ByVal Server As IWebServerManager)
            _ApplicationPool = ApplicationPool
            _Server = Server
        End Sub

        Private _ApplicationPool As DirectoryEntry
        Public ReadOnly Property ApplicationPool() As DirectoryEntry
            Get
                Return _ApplicationPool
            End Get
        End Property

        Private _Server As IWebServerManager

        Private ReadOnly Property Server() As IWebServerManager
            Get
                Return _Server
            End Get

        End Property


    End Class


    ''' <summary>
    ''' Reads and writes identity settings on the pool's own entry, so its changes are committed
    ''' together with that entry.
    ''' </summary>
    Public Class IIS6ApplicationPoolProcessModel

        Implements IApplicationPoolProcessModel

        Public Property IdentityType() As ApplicationPoolProcessModelIdentityType Implements IApplicationPoolProcessModel.IdentityType
            Get
                Dim Result As ApplicationPoolProcessModelIdentityType = ApplicationPoolProcessModelIdentityType.NetworkService

                Dim Identity As Object = ApplicationPool.Properties("AppPoolIdentityType").Value

                ' Metabase codes 0 to 3 map to LocalSystem, LocalService, NetworkService and
                ' SpecificUser. Any other code keeps the NetworkService default.
                If Identity = 0 Then
                    Result = ApplicationPoolProcessModelIdentityType.LocalSystem
                ElseIf Identity = 1 Then
                    Result = ApplicationPoolProcessModelIdentityType.LocalService
                ElseIf Identity = 2 Then
                    Result = ApplicationPoolProcessModelIdentityType.NetworkService
                ElseIf Identity = 3 Then
                    Result = ApplicationPoolProcessModelIdentityType.SpecificUser
                End If

                Return Result
            End Get
            Set(ByVal value As ApplicationPoolProcessModelIdentityType)
                ' -1 marks an identity type with no metabase code. Such a value is not written,
                ' and the stored identity is left unchanged.
                Dim Identity As Integer = -1
                Select Case value
                    Case ApplicationPoolProcessModelIdentityType.LocalSystem
                        Identity = 0
                    Case ApplicationPoolProcessModelIdentityType.LocalService
                        Identity = 1
                    Case ApplicationPoolProcessModelIdentityType.NetworkService
                        Identity = 2
                    Case ApplicationPoolProcessModelIdentityType.SpecificUser
                        Identity = 3
                End Select

                ' Only the four mapped identity types reach the property cache.
                If (Identity >= 0) Then
                    ApplicationPool.Properties("AppPoolIdentityType").Value = Identity
                End If
            End Set
        End Property

        Public Property UserName() As String Implements IApplicationPoolProcessModel.UserName
            Get
                Return ApplicationPool.Properties("WamUserName").Value
            End Get
            Set(ByVal value As String)
                ApplicationPool.Properties("WamUserName").Value = value
            End Set
        End Property

        Public Property Password() As String Implements IApplicationPoolProcessModel.Password
            Get
                Return ApplicationPool.Properties("WamUserPass").Value
            End Get
            Set(ByVal value As String)
                ApplicationPool.Properties("WamUserPass").Value = value
            End Set
        End Property

        Public Sub New(ByVal ApplicationPool As DirectoryEntry)
            _ApplicationPool = ApplicationPool
        End Sub

        Private _ApplicationPool As DirectoryEntry
        Public ReadOnly Property ApplicationPool() As DirectoryEntry
            Get
                Return _ApplicationPool
            End Get
        End Property

    End Class


End Namespace
