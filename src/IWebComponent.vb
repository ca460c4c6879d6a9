''' <summary>
''' Members shared by sites, applications and virtual directories: a full path, the owning server
''' manager, authentication setup, handler and script maps, a wildcard check and a request length
''' limit.
''' </summary>
Public Interface IWebComponent

    ReadOnly Property FullPath() As String
    ReadOnly Property Server() As IWebServerManager

    Sub ConfigureAuthenticationMethod(ByVal Configuration As AuthenticationMethodConfigurationBase)
    Sub ConfigureAuthenticationMethods(ByVal Configuration As AuthenticationMethodsConfiguration)

    ReadOnly Property HandlerMappings() As List(Of IHandlerMapping)
    ReadOnly Property ScriptMaps() As List(Of ScriptMap)
    Sub AddScriptMap(ByVal ScriptMap As ScriptMap)
    Sub RemoveScriptMap(ByVal ScriptMap As ScriptMap)

    Sub CopyScriptMaps(ByVal Component As IWebComponent)

    ReadOnly Property HasWildcardScriptMap() As Boolean

    Property RequestContentLengthLimit() As Long

End Interface
