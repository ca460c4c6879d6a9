Imports System.DirectoryServices
Imports System.Collections.Generic

Namespace IISAdsi

    ''' <summary>
    ''' IIS 6 manager: it supplies the IIS 6 site and pool types to the shared ADSI base.
    ''' </summary>
    Public Class IIS6Manager

        Inherits IISAdsiManager

        ''' <summary>
        ''' Filled on first access from the AppPools node and never refreshed, so pools changed
        ''' afterwards are not seen.
        ''' </summary>
        Private _ApplicationPools As Dictionary(Of String, IApplicationPool) = Nothing
        Public Overrides ReadOnly Property ApplicationPools() As System.Collections.Generic.Dictionary(Of String, IApplicationPool)
            Get
                If (_ApplicationPools Is Nothing) Then
                    _ApplicationPools = New Dictionary(Of String, IApplicationPool)
                    Dim PoolsEntry As DirectoryEntry = AppPoolsEntry
                    For Each AppPool As DirectoryEntry In PoolsEntry.Children
                        Dim ApplicationPool As New IIS6ApplicationPool(AppPool, Me)
                        ' A repeated pool name would make Add throw.
                        _ApplicationPools.Add(ApplicationPool.Name, ApplicationPool)
                    Next
                    PoolsEntry.Dispose()
                End If
                ' Callers get a copy, so adding or removing keys does not change the cache; the
                ' pool objects are shared.
                Return New Dictionary(Of String, IApplicationPool)(_ApplicationPools)

            End Get
        End Property

        ''' <summary>
        ''' The pool is written to the metabase at once. The pool returned is the cache's, so that
        ''' CommitChanges writes what is set on it.
        ''' </summary>
        Public Overrides Function AddApplicationPool(ByVal Name As String) As IApplicationPool
            Dim AppPoolEntry As DirectoryEntry = AppPoolsEntry.Children.Add(Name, "IIsApplicationPool")
            AppPoolEntry.CommitChanges()

            ' A cache loaded now holds the written pool; one loaded before takes it here.
            If _ApplicationPools Is Nothing Then
                Return Me.ApplicationPools(Name)
            End If

            Dim ApplicationPool As New IIS6ApplicationPool(AppPoolEntry, Me)
            _ApplicationPools.Add(ApplicationPool.Name, ApplicationPool)

            Return ApplicationPool
        End Function

        Public Overrides Sub RemoveApplicationPool(ByVal Name As String)
            RemoveCachedNode(_ApplicationPools, AppPoolsEntry, Name)
        End Sub

        Private ReadOnly Property AppPoolsEntry() As DirectoryEntry
            Get
                Return New DirectoryEntry(AdsiWebServicePath + "/AppPools")
            End Get
        End Property

        ''' <summary>
        ''' Loaded pools are written first, with their process model changes; then the sites and
        ''' the service.
        ''' </summary>
        Public Overrides Sub CommitChanges()
            If _ApplicationPools IsNot Nothing Then
                For Each Pool As IIS6ApplicationPool In _ApplicationPools.Values
                    Pool.ApplicationPool.CommitChanges()
                Next
            End If

            MyBase.CommitChanges()
        End Sub

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal RemoteServerName As String)
            MyBase.New(RemoteServerName)
        End Sub

        ''' <summary>
        ''' Hook the base calls for each site entry it finds.
        ''' </summary>
        Protected Overrides Function CreateSite(ByVal ServerManager As IISAdsiManager, ByVal Site As DirectoryEntry) As IISAdsiSite
            Return New IIS6Site(ServerManager, Site)
        End Function

    End Class

End Namespace
