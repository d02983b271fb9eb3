Imports System.Web

''' <summary>
''' Wraps the gcFileUpload control and passes its state through read-only properties; the upload
''' location is only kept in _uploadLocation.
''' </summary>
Public Class FileUploader
    Inherits System.Web.UI.UserControl

    ' variables at the user control level
    Private _uploadLocation As String

    ' properties of the user control
    Public ReadOnly Property hasFile() As Boolean
        Get
            hasFile = gcFileUpload.HasFile
        End Get
    End Property

    Public ReadOnly Property fileName() As String
        Get
            Try
                ' Any exception while reading the name returns an empty string instead of
                ' propagating to the caller.
                fileName = gcFileUpload.FileName
            Catch ex As Exception
                fileName = String.Empty
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Write-only, so callers can set the location but never read it back.
    ''' </summary>
    Public WriteOnly Property uploadLocation() As String
        Set(ByVal Value As String)
            _uploadLocation = Value
        End Set
    End Property

End Class
