' Holds one chat message, made of the MessageRoles value's name as role and a list of content
' parts; both are serialized.
Imports Newtonsoft.Json
Namespace ChatCompletions
    <JsonObject(MemberSerialization.OptIn)>
    Public Class MessageContainer
        <JsonProperty> Protected role As String
        <JsonProperty> Protected content As List(Of ContentObjectBase)


        Public Sub New(role As MessageRoles)
            Me.role = role.ToString
            content = New List(Of ContentObjectBase)
        End Sub

        Public Sub New(role As MessageRoles, content As List(Of ContentObjectBase))
            Me.New(role)
            Me.content = content
        End Sub

        Public Sub AddMessage(message As ContentObjectBase)
            ' Recreates the list when the two-argument constructor was given Nothing.
            If content Is Nothing Then content = New List(Of ContentObjectBase)
            content.Add(message)
        End Sub
    End Class

End Namespace
