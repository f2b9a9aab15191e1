''' <summary>
''' Tests conversation threads, file uploads and vector-store cleanup for both providers, with the
''' thread type chosen from the config given to the factory. Each conversation test runs in the same
''' order: create the thread, add messages, start a run, wait until the run reports "completed",
''' then fetch the reply id and read its text. The expected replies quote the user's last message,
''' and the attachment test also expects the file name. The same config object goes to every call on
''' a thread.
''' </summary>
Public Class ThreadTests
    <Fact>
    Public Sub J1_OpenAIConversation_ReadsTheReplyBack()
        Dim config = OpenAIConfig()
        ' The factory picks the thread subclass from the config, so an OpenAI config must yield a
        ' GPTThread.
        Dim thread = LLMThreadBase.GetAIThread(config)
        Assert.IsType(Of GPTThread)(thread)

        Assert.True(thread.AddSystemMessage("Antworte kurz.", config))
        Assert.True(thread.AddUserMessage("Wie heißt die Hauptstadt?", config))
        ' RunThread returns a run id, and WaitForRunAsync resolves to the run's final status.
        ' Calling .Result blocks because this test is synchronous.
        Dim runId = thread.RunThread(config)
        Assert.Equal("completed", WaitForRunAsync(thread, runId, config).Result)

        ' GetMessages returns the id of the reply, which GetMessageByID then turns into text.
        Dim replyId = thread.GetMessages(config)
        Assert.Equal("Answer to ""Wie heißt die Hauptstadt?"".", thread.GetMessageByID(replyId, config))
        ' Only the system and user messages added here are tracked locally. The reply id created
        ' on the server side is not among them.
        Assert.Equal(2, thread.GetLocalMessageIDs().Count)
        Assert.DoesNotContain(replyId, thread.GetLocalMessageIDs())
    End Sub

    <Fact>
    Public Async Function J2_AzureConversation_ReadsTheReplyBack() As Task
        Dim config = AzureConfig()
        ' This is the async path, where an Azure config yields an AzureGPTThread.
        Dim thread = Await LLMThreadBase.GetAIThreadAsync(config)
        Assert.IsType(Of AzureGPTThread)(thread)

        Assert.True(Await thread.AddSystemMessageAsync("Antworte kurz.", config))
        Assert.True(Await thread.AddUserMessageAsync("Was kostet das?", config))
        Dim runId = Await thread.RunThreadAsync(config)
        Assert.Equal("completed", Await WaitForRunAsync(thread, runId, config))

        Dim replyId = Await thread.GetMessagesAsync(config)
        Assert.Equal("Answer to ""Was kostet das?"".", Await thread.GetMessageByIDAsync(replyId, config))
    End Function

    <Fact>
    Public Async Function J3_UploadAndDeleteFiles_ForBothProviders() As Task
        ' The same text goes to a temp file, so each provider gets one upload from bytes and one
        ' from a path.
        Dim path = IO.Path.GetTempFileName()
        IO.File.WriteAllText(path, "Rechnung 4711")
        Dim mediaType = MediaTypeHeaderValue.Parse("text/plain")
        Dim document As New UploadDocConfig("rechnung.txt", Text.Encoding.UTF8.GetBytes("Rechnung 4711"), "text/plain", UploadPurposes.assistants)

        Dim openAI = OpenAIConfig()
        Dim fromBytes = Await GeneralUtils.UploadFileAsync(openAI, document)
        Dim fromPath = OpenAIUtils.UploadFileFromPath(UploadPurposes.assistants, path, mediaType, "rechnung.txt", openAI)
        Assert.StartsWith("file-", fromBytes)
        ' Two uploads of identical content still get distinct ids.
        Assert.NotEqual(fromBytes, fromPath)
        Assert.Equal(True, JObject.Parse(Await GeneralUtils.DeleteFileAsync(openAI, fromBytes))("deleted"))
        Assert.Equal(True, JObject.Parse(OpenAIUtils.DeleteFile(fromPath, openAI))("deleted"))
        ' Deleting an id a second time returns a body containing "error" rather than throwing.
        Assert.Contains("error", OpenAIUtils.DeleteFile(fromPath, openAI))

        Dim azure = AzureConfig()
        fromBytes = Await GeneralUtils.UploadFileAsync(azure, document)
        fromPath = AzureGPTUtils.UploadFileFromPath(UploadPurposes.assistants, path, mediaType, "rechnung.txt", azure)
        Assert.StartsWith("file-", fromPath)
        ' The deletes cross over: the general helper removes the path upload and the provider
        ' helper removes the byte upload. This shows that ids from either upload route work with
        ' both delete routes.
        Assert.Equal(True, JObject.Parse(Await GeneralUtils.DeleteFileAsync(azure, fromPath))("deleted"))
        Assert.Equal(True, JObject.Parse(AzureGPTUtils.DeleteFile(fromBytes, azure))("deleted"))
        Assert.Contains("error", AzureGPTUtils.DeleteFile(fromBytes, azure))
    End Function

    <Theory>
    <InlineData("OpenAI")>
    <InlineData("AzureGPT")>
    Public Sub J4_AttachAnUploadedDocument_TheReplyNamesIt(provider As String)
        ' The theory runs once per provider, and any name other than "OpenAI" gets the Azure
        ' config.
        Dim config = If(provider = "OpenAI", OpenAIConfig(), AzureConfig())
        Dim thread = LLMThreadBase.GetAIThread(config)
        Dim document As New UploadDocConfig("Mangelbericht.pdf", {37, 80, 68, 70}, "application/pdf", UploadPurposes.assistants)
        Dim fileId = GeneralUtils.UploadFileAsync(config, document).Result
        Assert.True(thread.IsDocumentProcessed(fileId, config))
        ' A just-uploaded id counts as processed, but an id that was never uploaded does not.
        Assert.False(thread.IsDocumentProcessed("file-unknown", config))

        ' The tool type is derived from the file name alone. For ".pdf" this is file_search, per
        ' the mapping test below.
        Dim tool As New FileTool(FileTypeToAssistantTool.GetFileTool(document.FileName))
        Assert.True(thread.AddUserMessage("Fasse den Bericht zusammen.", config, {New AttachmentObject(fileId, {tool})}))
        Assert.Equal("completed", WaitForRunAsync(thread, thread.RunThread(config), config).Result)
        Assert.Equal("Answer to ""Fasse den Bericht zusammen."", read from Mangelbericht.pdf.", thread.GetMessageByID(thread.GetMessages(config), config))
    End Sub

    <Fact>
    Public Sub GetFileTool_GivesTextDocumentsToFileSearch_AndOtherFilesToCodeInterpreter()
        ' Extension matching ignores case ("b.DOCX"). A bare name with no dot, such as "pdf",
        ' falls to code_interpreter.
        For Each name In {"a.pdf", "b.DOCX", "c.txt", "d.md", "e.html", "f.json", "g.pptx", "h.doc"}
            Assert.Equal(EFileTools.file_search, FileTypeToAssistantTool.GetFileTool(name))
        Next
        For Each name In {"a.csv", "b.xlsx", "c.png", "pdf"}
            Assert.Equal(EFileTools.code_interpreter, FileTypeToAssistantTool.GetFileTool(name))
        Next
    End Sub

    <Fact>
    Public Sub J5_ClearTheVectorStores_AndReportThoseAlreadyGone()
        Dim config = OpenAIConfig()
        Dim fileId = OpenAIUtils.UploadFile(UploadPurposes.assistants, {1, 2, 3}, MediaTypeHeaderValue.Parse("application/pdf"), "plan.pdf", config)
        Dim thread = LLMThreadBase.GetAIThread(config)
        Assert.True(thread.AddUserMessage("Lies den Plan.", config, {New AttachmentObject(fileId, {New FileTool(EFileTools.file_search)})}))

        Dim stores As JArray = OpenAIUtils.GetVectorStores(config)
        ' The vector store made for the file_search attachment carries the thread's ID in its
        ' name.
        Assert.Contains(stores, Function(store) store("name").ToString().Contains(thread.ID))
        OpenAIUtils.DeleteVectorStores(config, stores)
        Assert.Empty(OpenAIUtils.GetVectorStores(config))

        ' Deleting the same stores again fails for each one, and the failure is written to the
        ' console. Output is captured here and restored in Finally so later tests still write to
        ' the real console.
        Dim output As New IO.StringWriter()
        Dim console = System.Console.Out
        System.Console.SetOut(output)
        Try
            OpenAIUtils.DeleteVectorStores(config, stores)
        Finally
            System.Console.SetOut(console)
        End Try
        Assert.Contains("Failed to Delete:     {", output.ToString())
    End Sub

    <Fact>
    Public Sub WithoutApiKey_NoThreadIsMade_AndTheAddAndTheRunReportFailure()
        ' With an empty key the factory returns Nothing. A thread built with a valid config but
        ' used with the keyless one reports False on add, and the run returns the error text.
        Dim config = OpenAIConfig(key:="")
        Assert.Null(LLMThreadBase.GetAIThread(config))
        Dim thread = LLMThreadBase.GetAIThread(OpenAIConfig())

        Assert.False(thread.AddUserMessage("Hallo?", config))
        Assert.Contains("invalid_api_key", thread.RunThread(config))
    End Sub
End Class
