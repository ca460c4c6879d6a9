' Windows authentication setting for the directory-service components. It adds no settings of its
' own and only gives the base class its flag value.
Namespace IISAdsi
Public Class IISAdsiWindowsAuthenticationConfiguration
    Inherits IISAdsiAuthenticationMethodConfiguration
    Implements IWindowsAuthenticationConfiguration

    Protected Overrides Sub ApplySpecificConfiguration(ByVal Component As System.DirectoryServices.DirectoryEntry)
    End Sub

    Protected Overrides ReadOnly Property AuthFlagValue() As Integer
        Get
            Return 4
        End Get
    End Property

End Class
End Namespace
