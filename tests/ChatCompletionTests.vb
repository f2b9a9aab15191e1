''' <summary>
''' Checks the library's image chat-completion request under both the OpenAI and AzureGPT configs.
''' The first test puts a German question and a three-byte base64 image into one user message and
''' expects the serialized body to carry temperature 0.7. It posts that body through the library's
''' HTTP client to the request's endpoint and expects the answer to count one image and repeat the
''' text. The second test drives SetModel and reads the model back from the serialized JSON.
''' </summary>
Public Class ChatCompletionTests
    <Theory>
    <InlineData("OpenAI")>
    <InlineData("AzureGPT")>
    Public Async Function J6_ImageRequest_IsAnsweredFromWhatWasSent(provider As String) As Task
        Dim config = If(provider = "OpenAI", OpenAIConfig(), AzureConfig())
        Dim request = ChatCompletionBase.GetImageChatCompletion(config)
        Dim message As New MessageContainer(MessageRoles.user)
        message.AddMessage(New TextContentObject("Welcher Mangel ist zu sehen?"))
        message.AddMessage(New ImageContentObject(Convert.ToBase64String({255, 216, 255})))
        request.AddMessageContainer(message)
        Dim body = JsonConvert.SerializeObject(request)
        Assert.Equal(0.7, JObject.Parse(body)("temperature").Value(Of Double)())

        Using client = GeneralUtils.GetHttpClient(config)
            Dim response = Await client.PostAsync(request.GetChatCompletionEndpoint(config), New StringContent(body, Text.Encoding.UTF8, "application/json"))
            Dim answer = JObject.Parse(Await response.Content.ReadAsStringAsync())
            Assert.Equal("Read 1 image(s) with the text: Welcher Mangel ist zu sehen?", answer("choices")(0)("message")("content").ToString())
        End Using
    End Function

    <Fact>
    Public Sub SetModel_TakesKnownAndBetaNames_AndKeepsTheModelForUnknownOnes()
        For Each config In {OpenAIConfig(), AzureConfig()}
            Dim request = ChatCompletionBase.GetImageChatCompletion(config)
            Dim model = Function() JObject.Parse(JsonConvert.SerializeObject(request))("model").ToString()
            Assert.True(request.SetModel("gpt-4o-mini"))
            Assert.Equal("gpt-4o-mini", model())
            ' The input beta;o1-preview;x ends as the model o1-preview.
            Assert.True(request.SetModel("beta;o1-preview;x"))
            Assert.Equal("o1-preview", model())
            ' An unknown name gives False and leaves the previous model, still o1-preview.
            Assert.False(request.SetModel("gpt-5"))
            Assert.Equal("o1-preview", model())
        Next
    End Sub
End Class
