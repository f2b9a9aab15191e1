' Builds the chat-completion request body for the public OpenAI API. Newtonsoft.Json writes only
' the JsonProperty fields, so model, messages and temperature form the JSON body. It matches the
' Azure variant except for how the endpoint is built.
Imports Newtonsoft.Json
Namespace ChatCompletions
    <JsonObject(MemberSerialization.OptIn)>
    Public Class GPTChatCompletion
        Inherits ChatCompletionBase
        <JsonProperty> Protected model As String
        <JsonProperty> Protected messages As List(Of MessageContainer)
        <JsonProperty> Protected temperature As Double


        ''' <summary>
        ''' Takes the configuration's model name and a fixed temperature of 0.7.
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
        ''' The passed list replaces the empty list created by the chained constructor.
        ''' </summary>
        Public Sub New(model As String, temperature As Integer, messages As List(Of MessageContainer))
            Me.New(model, temperature)
            Me.messages = messages
        End Sub


        ''' <summary>
        ''' Exact known names are kept; "beta;x" takes the text after the first semicolon, e.g.
        ''' "beta;o1" gives "o1". Other values return False without touching model.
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
        ''' Returns the fixed OpenAI address and ignores the configuration, unlike the Azure
        ''' variant.
        ''' </summary>
        Public Overrides Function GetChatCompletionEndpoint(llmconfig As LLMConfig) As String
#Disable Warning BC42016 ' Implizite Konvertierung von "String" in "String()".
            Return OpenAIConsts.ChatCompletionsEndPoint
#Enable Warning BC42016 ' Implizite Konvertierung von "String" in "String()".
        End Function

    End Class
End Namespace
