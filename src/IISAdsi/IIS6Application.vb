' Ties the application's pool to the AppPoolId property of its metabase entry; the rest comes from
' the shared ADSI application base.
Imports System.DirectoryServices

Namespace IISAdsi

    Public Class IIS6Application

        Inherits IISAdsiApplication

        Public Overrides Property ApplicationPoolName() As String
            Get
                Return Application.Properties("AppPoolId").Value
            End Get
            Set(ByVal value As String)
                ' The value sits in the entry's property cache until the application's
                ' CommitChanges writes the entry.
                Application.Properties("AppPoolId").Value = value
            End Set
        End Property


        Public Sub New(ByVal Site As IISAdsiSite, ByVal Application As DirectoryEntry)
            MyBase.New(Site, Application)
        End Sub

    End Class

End Namespace
