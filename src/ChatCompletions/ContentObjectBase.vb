' Base for message content parts; its type string is written as the part's JSON "type" field.
Imports Newtonsoft.Json
Namespace ChatCompletions
    <JsonObject(MemberSerialization.OptIn)>
    Public MustInherit Class ContentObjectBase
        <JsonProperty> Protected type As String

        Public Sub New(type As String)
            Me.type = type
        End Sub
    End Class
End Namespace
