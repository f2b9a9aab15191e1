''' <summary>
''' Absolute OpenAI API addresses for threads, runs, files, vector stores and chat completions. The
''' {thread_id}, {run_id} and {file_id} placeholders are left for callers to replace. A German
''' instruction is also supplied for requests that need JSON output.
''' </summary>
Public Class OpenAIConsts
    'Root Path
    Private Const RootUrl = "https://api.openai.com/v1/"

    'Create an endpoint for a message
    Public Const MessageEndpoint As String = "https://api.openai.com/v1/threads/{thread_id}/messages"

    'Create a Run
    Public Const ThreadRunEndpoint As String = "https://api.openai.com/v1/threads/{thread_id}/runs"

    'Get Run Result
    Public Const ThreadRunResultEndpoint As String = "https://api.openai.com/v1/threads/{thread_id}/runs/{run_id}"

    'Create a Thread
    Public Const ThreadEndpoint As String = "https://api.openai.com/v1/threads"

    'Uploads or Downloads file
    Public Const FileEndpoint As String = "https://api.openai.com/v1/files"

    'delete/getinfo for file
    Public Const FileActionEndpoint As String = "https://api.openai.com/v1/files/{file_id}"

    'Create a vectorstore 
    Public Const VectorStoreEndpoint As String = "https://api.openai.com/v1/vector_stores"

    'Chatcompletions
    Public Const ChatCompletionsEndPoint As String = "https://api.openai.com/v1/chat/completions"


    ''' <summary>
    ''' German instruction asking for bare, unindented JSON with lowercase keys, where choice fields
    ''' are given as value pairs separated by semicolons.
    ''' </summary>
    Public Const JSON_Prompt = "Gib diese Antwort im JSON format zurück und NUR DAS JSON NICHTS ANDERES. Gib die JSON-Keys immer klein zurück. Formatiere es nicht mit Markdown oder Einrückungen.Nutze keine Escape-Character.Gebe bei Feldern mit Auswahl immer DAS PAAR AN WERTEN MIT getrennt mit Strichpunkten """";"""" und ohne Klammern. Wen ein Feld keine Auswahl hat gebe normal aus."

    ''' <summary>
    ''' Returns the JSON instruction only for AIProcessingOption.JSON. ClearText and any other value
    ''' give an empty string, so the result can always be appended to a prompt.
    ''' </summary>
    Public Shared Function GetProcessingString(procoption As AIProcessingOption) As String
        Select Case procoption
            Case AIProcessingOption.JSON
                Return JSON_Prompt
            Case AIProcessingOption.ClearText
                Return ""
        End Select
        Return ""
    End Function
End Class
