''' <summary>
''' Shared logic for web components such as sites and virtual directories, built on abstract members
''' a subclass supplies. The server manager is fixed at construction. ConfigureAuthenticationMethods
''' walks the given methods in order and casts each to AuthenticationMethodConfigurationBase before
''' passing it to ConfigureAuthenticationMethod, so any other implementation raises
''' InvalidCastException. CopyScriptMaps clones each map of the source component and adds it through
''' AddScriptMap, so the two components never share ScriptMap objects. HasWildcardScriptMap scans
''' ScriptMaps and returns True at the first map whose extension is "*". An empty list gives False.
''' </summary>
Public MustInherit Class WebComponentBase
    Implements IWebComponent

    Private _Server As IWebServerManager

    Public MustOverride ReadOnly Property FullPath() As String Implements IWebComponent.FullPath
    Public ReadOnly Property Server() As IWebServerManager Implements IWebComponent.Server
        Get
            Return _Server
        End Get
    End Property

    Public MustOverride Sub ConfigureAuthenticationMethod(ByVal Configuration As AuthenticationMethodConfigurationBase) Implements IWebComponent.ConfigureAuthenticationMethod

    Public Sub ConfigureAuthenticationMethods(ByVal Configuration As AuthenticationMethodsConfiguration) Implements IWebComponent.ConfigureAuthenticationMethods
        For Each Method As IAuthenticationMethodConfiguration In Configuration.AuthenticationMethods
            ConfigureAuthenticationMethod(CType(Method, AuthenticationMethodConfigurationBase))
        Next
    End Sub

    Public MustOverride ReadOnly Property HandlerMappings() As List(Of IHandlerMapping) Implements IWebComponent.HandlerMappings

    Public MustOverride ReadOnly Property ScriptMaps() As List(Of ScriptMap) Implements IWebComponent.ScriptMaps
    Public MustOverride Sub AddScriptMap(ByVal ScriptMap As ScriptMap) Implements IWebComponent.AddScriptMap
    Public MustOverride Sub RemoveScriptMap(ByVal ScriptMap As ScriptMap) Implements IWebComponent.RemoveScriptMap
    Public Sub CopyScriptMaps(ByVal Component As IWebComponent) Implements IWebComponent.CopyScriptMaps
        For Each ScriptMap As ScriptMap In Component.ScriptMaps
            AddScriptMap(ScriptMap.Clone)
        Next
    End Sub
    Public ReadOnly Property HasWildcardScriptMap() As Boolean Implements IWebComponent.HasWildcardScriptMap
        Get
            For Each ScriptMap As ScriptMap In ScriptMaps
                If ScriptMap.Extension = "*" Then _
                    Return True
            Next

            Return False
        End Get
    End Property

    Public MustOverride Property RequestContentLengthLimit() As Long Implements IWebComponent.RequestContentLengthLimit

    Public Sub New(ByVal Server As IWebServerManager)
        Me._Server = Server
    End Sub
End Class
