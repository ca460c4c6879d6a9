' IIS5 variant of the ADSI manager. It exposes exactly one application pool, the shared
' DefaultAppPool instance. AddApplicationPool returns that instance for any name, and
' RemoveApplicationPool leaves it in place. Sites are created as IIS5Site objects.
Imports System.DirectoryServices

Namespace IISAdsi
Public Class IIS5Manager
    Inherits IISAdsiManager

    Private _ApplicationPools As Dictionary(Of String, IApplicationPool) = Nothing

    Private DefaultAppPool As IIS5ApplicationPool = New IIS5ApplicationPool

    Public Overrides ReadOnly Property ApplicationPools() As System.Collections.Generic.Dictionary(Of String, IApplicationPool)
        Get
            If _ApplicationPools Is Nothing Then
                _ApplicationPools = New Dictionary(Of String, IApplicationPool)
                _ApplicationPools.Add(DefaultAppPool.Name, DefaultAppPool)
            End If

            ' Returns a copy of the one-entry cache, so callers cannot add pools to it.
            Return New Dictionary(Of String, IApplicationPool)(_ApplicationPools)

        End Get
    End Property

    Public Overrides Function AddApplicationPool(ByVal Name As String) As IApplicationPool

        Return DefaultAppPool

    End Function

    Public Overrides Sub RemoveApplicationPool(ByVal Name As String)

    End Sub

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal RemoteServerName As String)
        MyBase.New(RemoteServerName)
    End Sub

    Protected Overrides Function CreateSite(ByVal ServerManager As IISAdsiManager, ByVal Site As System.DirectoryServices.DirectoryEntry) As IISAdsiSite
        ' Factory hook that the base manager uses to wrap each site directory entry.
        Return New IIS5Site(ServerManager, Site)
    End Function

End Class
End Namespace
