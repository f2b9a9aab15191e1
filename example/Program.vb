' The library's one short example: asks an assistant one question, optionally about a file.
Module Program
    Function Main(args As String()) As Integer
        ' Six arguments are required and a seventh, a file, is optional; exit code 2 marks wrong
        ' usage and 1 a failure at the service.
        If args.Length < 6 Then
            Console.Error.WriteLine("usage: Example <OpenAI|AzureGPT> <api key> <endpoint> <assistant id> <model> <question> [file]")
            Return 2
        End If
        Dim config = LLMConfig.CreateLLMConfig(args(0), args(1), args(2), args(3), 60000, args(4))
        Dim thread = LLMThreadBase.GetAIThread(config)
        If thread Is Nothing Then
            Console.Error.WriteLine("The service made no thread.")
            Return 1
        End If

        Dim attachments As AttachmentObject() = Nothing
        If args.Length > 6 Then
            Dim fileName = Path.GetFileName(args(6))
            Dim document As New UploadDocConfig(fileName, File.ReadAllBytes(args(6)), "application/octet-stream", UploadPurposes.assistants)
            ' The upload blocks on Result, and the file is attached only once the thread reports
            ' it processed, so the run never sees an unready file.
            Dim fileId = GeneralUtils.UploadFileAsync(config, document).Result
            If Not thread.IsDocumentProcessed(fileId, config) Then
                Console.Error.WriteLine($"The file {fileName} was not processed.")
                Return 1
            End If
            ' The file tool for the attachment is chosen from the file name alone.
            attachments = {New AttachmentObject(fileId, {New FileTool(FileTypeToAssistantTool.GetFileTool(fileName))})}
        End If

        If Not thread.AddUserMessage(args(5), config, attachments) Then Return 1
        Dim runId = thread.RunThread(config)
        Dim status As String
        ' The loop polls every half second while the run is queued or in_progress. Any other
        ' status ends the loop, and only completed counts as success.
        Do
            status = thread.GetThreadStatus(runId, config)
            If status = "queued" OrElse status = "in_progress" Then Threading.Thread.Sleep(500)
        Loop While status = "queued" OrElse status = "in_progress"
        If status <> "completed" Then
            Console.Error.WriteLine($"The run ended {status}.")
            Return 1
        End If
        ' Prints whichever message GetMessageByID picks from the thread's message list.
        Console.WriteLine(thread.GetMessageByID(thread.GetMessages(config), config))
        Return 0
    End Function
End Module
