' A text content part, serialized as type "text" together with the given text.
Imports Newtonsoft.Json
Namespace ChatCompletions
    <JsonObject(MemberSerialization.OptIn)>
    Public Class TextContentObject
        Inherits ContentObjectBase
        <JsonProperty> Protected text As String

        Public Sub New(text As String)
            MyBase.New("text")
            Me.text = text
        End Sub
    End Class


End Namespace
