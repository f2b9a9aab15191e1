''' <summary>
''' Paths are relative to the configured endpoint. Callers replace the braced placeholders before
''' use.
''' </summary>
Public Class AzureAIConsts
    ''' <summary>
    ''' Includes the leading "?", so it is appended directly after a path.
    ''' </summary>
    Public Const ApiVersion = "?api-version=2024-07-01-preview"

    'Create an endpoint for a message
    Public Const MessageEndpointPath As String = "threads/{thread_id}/messages"

    'Create a Run
    Public Const ThreadRunEndpointPath As String = "threads/{thread_id}/runs"

    'Get Run Result
    Public Const ThreadRunResultEndpointPath As String = "threads/{thread_id}/runs/{run_id}"

    'Create a Thread
    Public Const ThreadEndpointPath As String = "threads"

    'Uploads or Downloads file
    Public Const FileEndpoint As String = "files"

    'delete/getinfo for file
    Public Const FileActionEndpoint As String = "files/{file_id}"

    'Chatcompletions
    Public Const ChatCompletionsEndPointPath As String = "deployments/{model_name}/chat/completions"


End Class
