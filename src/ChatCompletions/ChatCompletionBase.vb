' Abstract base for provider-specific chat-completion bodies; GetImageChatCompletion chooses the
' concrete class from the configuration's Provider.
Namespace ChatCompletions
    Public MustInherit Class ChatCompletionBase
        Public Shared Function GetImageChatCompletion(llmconfig As LLMConfig) As ChatCompletionBase
            Select Case llmconfig.Provider
                Case GeneralAIConsts.Provider.OpenAI
                    Return New GPTChatCompletion(llmconfig)
                Case GeneralAIConsts.Provider.AzureGPT
                    Return New AzureGPTChatCompletion(llmconfig)
            End Select
            ' Reached for Gemini or any provider without a case, so callers must check for
            ' Nothing.
            Return Nothing
        End Function

        Public MustOverride Function SetModel(model As String) As Boolean

        Public MustOverride Sub AddMessageContainer(message As MessageContainer)

        Public MustOverride Function GetChatCompletionEndpoint(llmconfig As LLMConfig) As String

    End Class
End Namespace
