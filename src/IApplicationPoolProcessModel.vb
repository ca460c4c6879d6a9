''' <summary>
''' Identity kinds a pool process can run as, and the process model that holds the kind plus a user
''' name and password.
''' </summary>
Public Enum ApplicationPoolProcessModelIdentityType
    LocalSystem
    LocalService
    NetworkService
    SpecificUser
    ApplicationPoolIdentity
End Enum

Public Interface IApplicationPoolProcessModel

    Property IdentityType() As ApplicationPoolProcessModelIdentityType
    Property UserName() As String
    Property Password() As String

End Interface
