Namespace IISAdsi
''' <summary>
''' Always reports NetworkService with empty credentials. Values assigned to any property are
''' discarded.
''' </summary>
Public Class IIS5ApplicationPoolProcessModel
    Implements IApplicationPoolProcessModel

    ''' <summary>
    ''' The setter stores nothing, so reading IdentityType after assigning another value still
    ''' returns NetworkService, and a read-back cannot confirm that a change took effect.
    ''' </summary>
    Public Property IdentityType() As ApplicationPoolProcessModelIdentityType Implements IApplicationPoolProcessModel.IdentityType
        Get
            Return ApplicationPoolProcessModelIdentityType.NetworkService
        End Get
        Set(ByVal value As ApplicationPoolProcessModelIdentityType)

        End Set
    End Property

    Public Property UserName() As String Implements IApplicationPoolProcessModel.UserName
        Get
            ' This returns String.Empty rather than Nothing, so callers can compare or concatenate
            ' the value without a null check.
            Return String.Empty
        End Get
        Set(ByVal value As String)

        End Set
    End Property

    Public Property Password() As String Implements IApplicationPoolProcessModel.Password
        Get
            ' Password also reads back empty even after an assignment, just like UserName.
            Return String.Empty
        End Get
        Set(ByVal value As String)

        End Set
    End Property

End Class
End Namespace
