' Detects which web server generation is installed from the registry and creates the matching
' manager factory. GetInstalledServerTypes feeds every other method. The GetManagerFactory
' overloads pick a type from its result and hand it to InstantiateManagerFactory, which maps each
' type to a concrete factory.
Imports Microsoft.Win32

Public Class WebServerManagement

    Public Enum AuthenticationMethod
        Anonymous
        Windows
        Basic
    End Enum

    Public Enum WebServerType
        IIS7
        IIS6
        IIS5
    End Enum

    Public Shared Function GetInstalledServerTypes() As Dictionary(Of WebServerType, Object)
        Dim Types As New Dictionary(Of WebServerType, Object)
        Dim InstallType As Integer

        ' GetValue returns Nothing when the key is missing and the default 0 when the value is
        ' missing. Both become 0, which matches no case.
        InstallType = CInt(Registry.GetValue("HKEY_LOCAL_MACHINE\Software\Microsoft\InetStp", "MajorVersion", 0))

        ' Major versions 10, 8 and 7 all map to IIS7, so the result holds at most one entry and is
        ' empty for any other version.
        Select Case InstallType
            Case 10
                Types.Add(WebServerType.IIS7, Nothing)
            Case 8
                Types.Add(WebServerType.IIS7, Nothing)
            Case 7
                Types.Add(WebServerType.IIS7, Nothing)
            Case 6
                Types.Add(WebServerType.IIS6, Nothing)
            Case 5
                Types.Add(WebServerType.IIS5, Nothing)
        End Select

        Return Types
    End Function

    Public Shared Function IsServerTypeInstalled(ByVal ServerType As WebServerType) As Boolean
        Return GetInstalledServerTypes.ContainsKey(ServerType)
    End Function

    Public Shared Function GetManagerFactory() As IWebServerManagerFactory
        Dim Factory As IWebServerManagerFactory = Nothing
        Dim InstalledServerTypes As Dictionary(Of WebServerType, Object)

        InstalledServerTypes = WebServerManagement.GetInstalledServerTypes

        ' An empty result, including an unknown or unreadable version, raises an exception here
        ' rather than returning Nothing.
        If InstalledServerTypes.Count = 0 Then Throw New Exception("No web servers are installed.")

        If InstalledServerTypes.Count = 1 Then
            ' There's only one choice
            Dim ChosenType As WebServerType

            For Each Type As WebServerType In InstalledServerTypes.Keys
                ChosenType = Type
            Next

            Factory = InstantiateManagerFactory(ChosenType)
        End If

        Return Factory
    End Function

    Public Shared Function GetManagerFactory(ByVal TypePreferences As List(Of WebServerType)) As IWebServerManagerFactory
        Dim Factory As IWebServerManagerFactory = Nothing
        Dim InstalledServerTypes As Dictionary(Of WebServerType, Object)

        InstalledServerTypes = WebServerManagement.GetInstalledServerTypes

        If InstalledServerTypes.Count = 0 Then Throw New Exception("No web servers are installed.")

        ' Preferences are tried in list order and the first installed one wins. If none is
        ' installed, or the list is empty, Nothing is returned.
        For Each Type As WebServerType In TypePreferences
            If InstalledServerTypes.ContainsKey(Type) Then
                Factory = InstantiateManagerFactory(Type)
                Exit For
            End If
        Next

        Return Factory
    End Function

    Public Shared Function GetManagerFactory(ByVal Type As WebServerType) As IWebServerManagerFactory
        ' Wraps the single type in a one-item preference list. If another type is installed but
        ' this one is not, the result is Nothing rather than an exception.
        Dim Preferences As New List(Of WebServerType)

        Preferences.Add(Type)

        Return GetManagerFactory(Preferences)
    End Function

    Public Shared Function InstantiateManagerFactory(ByVal Type As WebServerType) As IWebServerManagerFactory
        Dim Factory As IWebServerManagerFactory = Nothing

        Select Case Type
            Case WebServerType.IIS7
                Factory = New IIS7.IIS7ManagerFactory
            Case WebServerType.IIS6
                Factory = New IISAdsi.IIS6ManagerFactory
            Case WebServerType.IIS5
                Factory = New IISAdsi.IIS5ManagerFactory
            ' Reached only by values outside the enum, such as an integer cast to WebServerType.
            Case Else
                Throw New Exception("Invalid or unsupported web server manager type")
        End Select

        Return Factory
    End Function

End Class
