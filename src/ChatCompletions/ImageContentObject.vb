' An image content part with JSON type "image_url", wrapping an ImageContainer that holds the
' image as a data URL.
Imports Newtonsoft.Json
Namespace ChatCompletions
    <JsonObject(MemberSerialization.OptIn)>
    Public Class ImageContentObject
        Inherits ContentObjectBase
        <JsonProperty> Protected image_url As ImageContainer


        Public Sub New()
            MyBase.New("image_url")
            image_url = Nothing
        End Sub
        Public Sub New(image As ImageContainer)
            MyBase.New("image_url")
            image_url = image
        End Sub

        Public Sub New(image As String)
            MyBase.New("image_url")
            image_url = New ImageContainer(image)
        End Sub
    End Class

    Public Class ImageContainer
        Public url As String
        Public Sub New(content As String)
            ' Adds a JPEG data-URL header, so content must be bare base64; e.g. "abc" becomes
            ' "data:image/jpeg;base64,abc".
            url = "data:image/jpeg;base64," + content
        End Sub
    End Class


End Namespace
