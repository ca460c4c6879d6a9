''' <summary>
''' Common base for virtual directories. It keeps the owning application, takes the server manager
''' from it, and leaves Path and PhysicalPath to subclasses. FullPath appends Path to the
''' application's FullPath. SiteRelativeVirtualPath appends Path to the application's Path after
''' trimming a trailing slash. Both skip the append when Path is "/", so the application's root
''' directory shares the application's own path. A Nothing application fails in the constructor when
''' its Server is read.
''' </summary>
Public MustInherit Class VirtualDirectoryBase
    Inherits WebComponentBase
    Implements IVirtualDirectory

    Protected _Application As IApplication

    Public MustOverride ReadOnly Property Path() As String Implements IVirtualDirectory.Path
    Public Overrides ReadOnly Property FullPath() As String
        Get
            Dim Path As String

            Path = Application.FullPath

            If Me.Path <> "/" Then
                Path += Me.Path
            End If

            Return Path
        End Get
    End Property
    ''' <summary>
    ''' Example: application "/app" with Path "/images" gives "/app/images"; with Path "/" gives
    ''' "/app". Under the root application "/", Path "/images" gives "/images".
    ''' </summary>
    Public ReadOnly Property SiteRelativeVirtualPath() As String
        Get
            Dim Path As String

            Path = Application.Path

            If Me.Path <> "/" Then
                Path = Path.TrimEnd("/"c) & Me.Path
            End If

            Return Path
        End Get
    End Property
    Public MustOverride Property PhysicalPath() As String Implements IVirtualDirectory.PhysicalPath

    Public ReadOnly Property Application() As IApplication Implements IVirtualDirectory.Application
        Get
            Return _Application
        End Get
    End Property

    Sub New(ByVal Application As IApplication)
        MyBase.New(Application.Server)

        Me._Application = Application
    End Sub
End Class
