' A message whose role is stored as the MessageRoles member's name, with its text and the
' attachments array as passed, Nothing included.
Imports TORTERIO.LLMConnector.GeneralAIConsts
Namespace Threads
Public Class MessageObject
    Public role As String
    Public content As String
    Public attachments As AttachmentObject()
    Public Sub New(role As MessageRoles, content As String, attachment As AttachmentObject())
        Me.role = role.ToString()
        Me.content = content
        Me.attachments = attachment
    End Sub
End Class
End Namespace
