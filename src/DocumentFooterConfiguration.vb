' Holds settings for a document footer: whether it is on, and whether its content comes from the
' stored text or from a file. Nothing here reads the file or checks that the chosen source matches
' the field that is filled.
Imports System.IO

Public Class DocumentFooterConfiguration

    ''' <summary>
    ''' Values 0 and 1 are fixed, so a stored number maps back to the same source.
    ''' </summary>
    Public Enum FooterSource
        Text = 0
        File = 1
    End Enum

    Private _Enabled As Boolean = False
    Private _Source As DocumentFooterConfiguration.FooterSource = FooterSource.Text
    Private _FooterText As String = ""
    ''' <summary>
    ''' Starts as Nothing, unlike the text, which starts empty.
    ''' </summary>
    Private _FooterFile As FileInfo

    Public Property Enabled() As Boolean
        Get
            Return _Enabled
        End Get
        Set(ByVal value As Boolean)
            _Enabled = value
        End Set
    End Property

    Public Property Source() As DocumentFooterConfiguration.FooterSource
        Get
            Return _Source
        End Get
        Set(ByVal value As DocumentFooterConfiguration.FooterSource)
            _Source = value
        End Set
    End Property

    Public Property FooterText() As String
        Get
            Return _FooterText
        End Get
        Set(ByVal value As String)
            _FooterText = value
        End Set
    End Property

    Public Property FooterFile() As FileInfo
        Get
            Return _FooterFile
        End Get
        Set(ByVal value As FileInfo)
            _FooterFile = value
        End Set
    End Property

End Class
