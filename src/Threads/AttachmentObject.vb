' Links one uploaded file id with the FileTool array offered for it in a message.
Imports TORTERIO.LLMConnector.Threads.Prompts
Namespace Threads
Public Class AttachmentObject
    Public file_id As String
    Public tools As FileTool()

    Public Sub New(fileid As String, tools As FileTool())
        file_id = fileid
        Me.tools = tools

    End Sub
End Class
End Namespace
