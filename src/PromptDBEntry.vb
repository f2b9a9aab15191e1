' Record of one stored prompt. The empty constructor gives an empty Guid, empty strings and a new
' dictionary, while the full constructor keeps the caller's dictionary reference as is.
Imports TORTERIO.LLMConnector.GeneralAIConsts
Public Class PromptDBEntry
    Public ID As Guid = Guid.Empty
    Public DisplayName As String = String.Empty
    Public Assigns As New Dictionary(Of Prompts.TypeKeys, String)
    Public Content As String = String.Empty
    Public Description As String = String.Empty

    Public Sub New()

    End Sub

    Public Sub New(id As Guid, displayName As String, assigns As Dictionary(Of Prompts.TypeKeys, String), content As String, description As String)
        Me.ID = id
        Me.DisplayName = displayName
        Me.Assigns = assigns
        Me.Content = content
        Me.Description = description
    End Sub
End Class
