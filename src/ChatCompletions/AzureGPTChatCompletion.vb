Imports Newtonsoft.Json
Namespace ChatCompletions
    <JsonObject(MemberSerialization.OptIn)>
    Public Class AzureGPTChatCompletion
        Inherits ChatCompletionBase
        <JsonProperty> Protected model As String
        <JsonProperty> Protected messages As List(Of MessageContainer)
        <JsonProperty> Protected temperature As Double


        ''' <summary>
        ''' Uses the configuration's model name and a fixed temperature of 0.7.
        ''' </summary>
        Public Sub New(llmConfig As LLMConfig)
            Me.New(llmConfig.ModelName, 0.7)
        End Sub

        Public Sub New(model As String, temperature As Double)
            Me.model = model
            Me.temperature = temperature
            Me.messages = New List(Of MessageContainer)
        End Sub
        ''' <summary>
        ''' The passed list replaces the empty list made by the chained constructor; if Nothing is
        ''' passed, AddMessageContainer recreates the list later.
        ''' </summary>
        Public Sub New(model As String, temperature As Integer, messages As List(Of MessageContainer))
            Me.New(model, temperature)
            Me.messages = messages
        End Sub

        ''' <summary>
        ''' Three exact names are kept as given, and "beta;x" sets model to the text after the first
        ''' semicolon, e.g. "beta;o1" gives "o1". Any other value, including Nothing, returns False
        ''' and leaves model unchanged.
        ''' </summary>
        Public Overrides Function SetModel(model As String) As Boolean
            Select Case model
                Case "gpt-4o-mini"
                    Me.model = "gpt-4o-mini"
                Case "gpt-4o"
                    Me.model = "gpt-4o"
                Case "gpt-3.5-turbo"
                    Me.model = "gpt-3.5-turbo"
                Case Else
                    If model IsNot Nothing AndAlso model.StartsWith("beta;", StringComparison.Ordinal) Then
                        Me.model = model.Split(";")(1)
                    Else
                        Return False
                    End If
            End Select
            Return True
        End Function

        Public Overrides Sub AddMessageContainer(message As MessageContainer)
            If messages Is Nothing Then messages = New List(Of MessageContainer)
            messages.Add(message)
        End Sub

        ''' <summary>
        ''' E.g. EndPoint "E/" and ModelName "m" give "E/deployments/m/chat/completions" followed by
        ''' the api-version query string.
        ''' </summary>
        Public Overrides Function GetChatCompletionEndpoint(llmconfig As LLMConfig) As String
#Disable Warning BC42016 ' Implizite Konvertierung von "String" in "String()".
            ' The config EndPoint must end with "/". ModelName comes from the config, not from
            ' SetModel.
            Return llmconfig.EndPoint + AzureAIConsts.ChatCompletionsEndPointPath.Replace("{model_name}", llmconfig.ModelName) + AzureAIConsts.ApiVersion
#Enable Warning BC42016 ' Implizite Konvertierung von "String" in "String()".
        End Function

    End Class
End Namespace
