Imports System.IO
Imports Microsoft.Win32

' The tests share the registry and the current directory, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A temporary copy of the sample machine of stubs/, made the machine that the stand-ins work on:
''' windir and the current directory point at it, and the registry holds the IIS major version.
''' </summary>
Friend Module SampleMachine

    Friend Root As String

    ''' <summary>
    ''' Mono reads MONO_REGISTRY_PATH once, so the first copy's registry serves the whole run. A
    ''' MajorVersion of 0 removes the value, as on a machine without IIS.
    ''' </summary>
    Friend Sub Install(ByVal MajorVersion As Integer)
        Root = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        FileIO.FileSystem.CopyDirectory(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SampleMachine"), Root)
        Environment.SetEnvironmentVariable("windir", Path.Combine(Root, "Windows"))
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Root, "Registry"))
        Environment.CurrentDirectory = Root
        Dim InetStp As RegistryKey = Registry.LocalMachine.CreateSubKey("Software\Microsoft\InetStp")
        If MajorVersion = 0 Then
            InetStp.DeleteValue("MajorVersion", False)
        Else
            InetStp.SetValue("MajorVersion", MajorVersion)
        End If
    End Sub

    ''' <summary>
    ''' Installs that version and opens a manager through WebServerManagement, as a caller does.
    ''' </summary>
    Friend Function OpenManager(ByVal MajorVersion As Integer) As IWebServerManager
        Install(MajorVersion)
        Return WebServerManagement.GetManagerFactory().InstantiateManager()
    End Function

    ''' <summary>
    ''' A new manager on the installed server, to read back what another one committed.
    ''' </summary>
    Friend Function Reopen() As IWebServerManager
        Return WebServerManagement.GetManagerFactory().InstantiateManager()
    End Function

    Friend Function ReadFile(ByVal RelativePath As String) As XDocument
        Return XDocument.Load(Path.Combine(Root, RelativePath))
    End Function

End Module
