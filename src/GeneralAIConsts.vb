''' <summary>
''' Shared constants for AI calls. They include a provider enum used to choose a chat-completion
''' class, a German wait message, and error results written as small JSON objects with one "error"
''' key.
''' </summary>
Public Class GeneralAIConsts
    Public Enum Provider
        OpenAI
        AzureGPT
        Gemini
    End Enum
    Public Const AI_ActionWaitText = "Bitte warten Sie einen Moment"

    Public Const No_Network As String = "{""error"":""Internet Connection Disabled""}"
    Public Const No_ApiKey As String = "{""error"":""No API Key Provided""}"
    Public Const AI_NoPromptException As String = "{""error"":""No Prompt Found""}"
    Public Const AI_UnsupportedFileTypeException As String = "{""error"":""Not supported File Type""}"
    Public Const AI_AddMessageException As String = "{""error"":""Failed to Add Message to Thread""}"
    Public Const AI_FileUploadException As String = "{""error"":""File Upload Failed""}"
    Public Const AI_ThreadResultException As String = "{""error"":""Timeout at Thread_Run_Result""}"
    ''' <summary>
    ''' The text holds the literal token $RunID$, and nothing in this class replaces it.
    ''' </summary>
    Public Const AI_ThreadFailException As String = "{""error"":""Thread Failed to Run ID: $RunID$""}"
    Public Const AI_NoMessages As String = "{""error"":""No MessageIds Found""}"
    Public Const AI_OperationCanceledException As String = "{""error"":""Operation Canceled""}"
    Public Enum Errors
        No_Identifier
        TimeOut
        No_Response
    End Enum

End Class
