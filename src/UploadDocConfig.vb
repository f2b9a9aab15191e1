''' <summary>
''' Bundles one file's name, bytes, media type and purpose, the inputs UploadFile takes, except that
''' the media type is kept as a plain string.
''' </summary>
Public Class UploadDocConfig
    Public Property FileName As String
    Public Property FileData As Byte()
    Public Property MediaType As String
    Public Property Purpose As UploadPurposes
    Public Sub New(filename As String, filedata As Byte(), mediatype As String, purpose As UploadPurposes)
        Me.FileName = filename
        Me.FileData = filedata
        Me.MediaType = mediatype
        Me.Purpose = purpose
    End Sub
End Class
