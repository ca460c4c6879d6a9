' Turns anonymous access on or off through bit 1 of AuthFlags, and writes the anonymous account's
' user name and password to the same entry. The credentials are held only in memory until Apply
' runs.
Namespace IISAdsi

    Public Class IISAdsiAnonymousAuthenticationConfiguration

        Inherits IISAdsiAuthenticationMethodConfiguration

        Implements IAnonymousAuthenticationConfiguration

        Public Sub New()
        End Sub

        Private _UserName As String

        Public Property UserName() As String Implements IAnonymousAuthenticationConfiguration.UserName
            Get
                Return _UserName
            End Get
            Set(ByVal value As String)
                _UserName = value
            End Set
        End Property

        Private _Password As String

        Public Property Password() As String Implements IAnonymousAuthenticationConfiguration.Password
            Get
                Return _Password
            End Get
            Set(ByVal value As String)
                _Password = value
            End Set
        End Property


        ''' <summary>
        ''' Runs after the AuthFlags bit has been updated. It writes both values whether or not the
        ''' method is enabled.
        ''' </summary>
        Protected Overrides Sub ApplySpecificConfiguration(ByVal Component As System.DirectoryServices.DirectoryEntry)
            Component.Properties("anonymoususername").Value = UserName

            Component.Properties("anonymousUserPass").Value = Password
        End Sub

        ''' <summary>
        ''' Bit 1 of AuthFlags. Basic authentication uses 2, so both methods can be set on one entry
        ''' at the same time.
        ''' </summary>
        Protected Overrides ReadOnly Property AuthFlagValue() As Integer
            Get
                Return 1
            End Get
        End Property

    End Class

End Namespace
