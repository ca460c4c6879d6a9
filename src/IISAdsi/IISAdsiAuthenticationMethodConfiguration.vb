' Applies an authentication method to a metabase entry by setting or clearing that method's bit in
' AuthFlags, then lets the subclass write its own settings. Each subclass supplies its bit value.
Imports System.DirectoryServices

Namespace IISAdsi

    Public MustInherit Class IISAdsiAuthenticationMethodConfiguration

        Inherits AuthenticationMethodConfigurationBase

        Public Overrides Sub Apply(ByVal Data As Object)
            Dim Component As DirectoryEntry = DirectCast(Data, DirectoryEntry)

            ' An unset AuthFlags converts to 0. Example: flags 3 with bit 2 disabled gives 3 And
            ' Not 2 = 1; enabling bit 1 on flags 2 gives 3.
            Dim AuthFlags As Integer = CInt(Component.Properties("AuthFlags").Value)

            If Enabled Then
                AuthFlags = AuthFlags Or AuthFlagValue
            Else
                AuthFlags = AuthFlags And Not AuthFlagValue
            End If

            Component.Properties("AuthFlags").Value = AuthFlags

            ApplySpecificConfiguration(Component)
        End Sub

        Protected MustOverride Sub ApplySpecificConfiguration(ByVal Component As System.DirectoryServices.DirectoryEntry)

        Protected MustOverride ReadOnly Property AuthFlagValue() As Integer
    End Class

End Namespace
