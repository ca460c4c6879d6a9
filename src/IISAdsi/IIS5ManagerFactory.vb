Namespace IISAdsi
''' <summary>
''' Creates IIS5Manager instances, local or remote.
''' </summary>
Public Class IIS5ManagerFactory
    Inherits IISAdsiManagerFactory

    ''' <summary>
    ''' This uses the parameterless IIS5Manager constructor, whereas OpenRemoteManager passes a
    ''' server name.
    ''' </summary>
    Public Overrides Function InstantiateManager() As IWebServerManager

        Return New IIS5Manager

    End Function

    Public Overrides Function OpenRemoteManager(ByVal ServerName As String) As IWebServerManager

        ' ServerName reaches the constructor unchecked, including Nothing or empty values.
        Return New IIS5Manager(ServerName)

    End Function

End Class
End Namespace
