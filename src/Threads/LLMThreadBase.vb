Imports Newtonsoft.Json
Imports System.Threading.Tasks

Namespace Threads
''' <summary>
''' This class is a base for LLM threads (like ChatGPT Assistents API) that have history 
''' and several methods like the ability to add new message or to check the thread state or cancel it
''' you should inherit from this class to create the specific implementation (e.g. GPTThread)
''' </summary>
Public MustInherit Class LLMThreadBase

    Public ID As String
    Protected pThreadURI As String
    Protected pMessages As New List(Of String)


    ''' <summary>
    ''' The shared Add*Message helpers only ever call AddMessageAsync. This synchronous overload is
    ''' never reached from this class.
    ''' </summary>
    Protected MustOverride Function AddMessage(message As MessageObject, llmConfig As LLMConfig) As Boolean
    Protected MustOverride Function AddMessageAsync(message As MessageObject, llmConfig As LLMConfig) As Task(Of Boolean)
    ''' <summary>
    ''' run the thread after adding the messages
    ''' </summary>
    ''' <returns>run id</returns>
    Public MustOverride Function RunThread(llmConfig As LLMConfig) As String
    Public MustOverride Function RunThreadAsync(llmConfig As LLMConfig) As Task(Of String)
    Public MustOverride Function GetThreadStatus(runid As String, llmConfig As LLMConfig) As String
    Public MustOverride Function GetThreadStatusAsync(runID As String, llmConfig As LLMConfig) As Task(Of String)
    Public MustOverride Function GetLocalMessageIDs() As List(Of String)
    Public MustOverride Function GetMessages(llmConfig As LLMConfig) As String
    Public MustOverride Function GetMessagesAsync(llmConfig As LLMConfig) As Task(Of String)
    Public MustOverride Function GetMessageByID(messageid As String, llmConfig As LLMConfig) As String
    Public MustOverride Function GetMessageByIDAsync(messageid As String, llmConfig As LLMConfig) As Task(Of String)
    Public MustOverride Function IsDocumentProcessed(fileid As String, llmConfig As LLMConfig) As Boolean
    Public MustOverride Function IsDocumentProcessedAsync(fileid As String, llmConfig As LLMConfig) As Task(Of Boolean)
    Public Shared Function GetAIThread(ByVal llmConfig As LLMConfig) As LLMThreadBase
        ' The async call runs on the thread pool so that the blocking Wait below does not depend
        ' on the caller's synchronization context. On timeout the task is not cancelled and keeps
        ' running, and its result is discarded. If the task faults, Wait throws an
        ' AggregateException instead of returning Nothing.
        Dim getThreadTask = Task.Run(Function() GetAIThreadAsync(llmConfig))
        ' Wait for the task to complete or time out.
        If getThreadTask.Wait(llmConfig.TimeOut) Then
            ' The task completed within the timeout.
            Return getThreadTask.Result
        Else
            ' The task did not complete within the timeout.
            Return Nothing
        End If
    End Function

    Public Shared Async Function GetAIThreadAsync(ByVal llmConfig As LLMConfig) As Task(Of LLMThreadBase)
        Select Case llmConfig.Provider
            Case GeneralAIConsts.Provider.AzureGPT
                Return Await AzureGPTThread.GetThreadAsync(llmConfig)
            Case GeneralAIConsts.Provider.OpenAI
                Return Await GPTThread.GetThreadAsync(llmConfig)
            ' An unsupported provider yields Nothing, so a Nothing from GetAIThread can mean
            ' an unknown provider, a timeout or a service error.
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' add additional message (from the chat conversation)
    ''' </summary>
    ''' <param name="content">the full user prompt, including user text, instructions, filenames etc, </param>
    ''' <param name="attachment"></param>
    ''' <returns></returns>
    Public Function AddUserMessage(content As String, llmConfig As LLMConfig, Optional attachment() As AttachmentObject = Nothing) As Boolean
        ' Unlike GetAIThread and AddSystemMessage, this waits a fixed 15000 ms (15 s) and ignores
        ' llmConfig.TimeOut.
        Dim addMessageTask = Task.Run(Function() AddUserMessageAsync(content, llmConfig, attachment))
        ' Wait for the task to complete or time out.
        If addMessageTask.Wait(15000) Then
            ' The task completed within the timeout.
            Return addMessageTask.Result
        Else
            ' The task did not complete within the timeout.
            Return False
        End If
    End Function

    Public Function AddSystemMessage(content As String, llmConfig As LLMConfig, Optional attachment() As AttachmentObject = Nothing) As Boolean
        ' A timeout returns False, the same as a rejected add, so callers cannot tell the two
        ' cases apart.
        Dim addMessageTask = Task.Run(Function() AddSystemMessageAsync(content, llmConfig, attachment))
        ' Wait for the task to complete or time out.
        If addMessageTask.Wait(llmConfig.TimeOut) Then
            ' The task completed within the timeout.
            Return addMessageTask.Result
        Else
            ' The task did not complete within the timeout.
            Return False
        End If
    End Function

    Public Async Function AddUserMessageAsync(content As String, llmConfig As LLMConfig, Optional attachment() As AttachmentObject = Nothing) As Task(Of Boolean)
        ' add the user's question to the thread
        Dim mes As New MessageObject(MessageRoles.user, content, attachment)
        ' Returns whatever the subclass reports for the add. No local bookkeeping such as
        ' pMessages happens here.
        Return Await AddMessageAsync(mes, llmConfig)
    End Function

    ''' <summary>
    ''' add_system_message  (from the chat conversation)
    ''' </summary>
    ''' <param name="content">the full assistant prompt, including assistant text, instructions, filenames etc, </param>
    ''' <param name="attachment"></param>
    ''' <returns></returns>
    Public Async Function AddSystemMessageAsync(content As String, llmConfig As LLMConfig, Optional attachment() As AttachmentObject = Nothing) As Task(Of Boolean)
        ' add the assistant's answer to the thread
        Dim mes As New MessageObject(MessageRoles.assistant, content, attachment)
        ' Despite the method name, the message is stored with the assistant role, not a system
        ' role.
        Return Await AddMessageAsync(mes, llmConfig)
    End Function
End Class
End Namespace
