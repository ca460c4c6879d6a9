' Turns basic authentication on or off through bit 2 of AuthFlags only; it writes no other
' settings to the entry.
Namespace IISAdsi

    Public Class IISAdsiBasicAuthenticationConfiguration

        Inherits IISAdsiAuthenticationMethodConfiguration

        Implements IBasicAuthenticationConfiguration

        Public Sub New()
        End Sub

        Protected Overrides Sub ApplySpecificConfiguration(ByVal Component As System.DirectoryServices.DirectoryEntry)

        End Sub

        Protected Overrides ReadOnly Property AuthFlagValue() As Integer
            Get
                Return 2
            End Get
        End Property

    End Class

End Namespace
