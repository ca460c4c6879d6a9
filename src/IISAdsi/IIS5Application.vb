' IIS5 variant of the ADSI application. It reports the fixed pool name "DefaultAppPool" and
' ignores any attempt to set another.
Imports System.DirectoryServices

Namespace IISAdsi
Public Class IIS5Application
    Inherits IISAdsiApplication

    Public Overrides Property ApplicationPoolName() As String
        Get
            Return "DefaultAppPool"
        End Get
        Set(ByVal value As String)

        End Set
    End Property

    Public Sub New(ByVal Site As IISAdsiSite, ByVal Application As System.DirectoryServices.DirectoryEntry)
        MyBase.New(Site, Application)
    End Sub

End Class
End Namespace
