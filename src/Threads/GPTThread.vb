Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Net
Imports System.Net.Http

Namespace Threads
    ''' <summary>A ChatGPT-powered implementation of <see cref="LLMThreadBase" /> abstraction.</summary>
    Public Class GPTThread
        Inherits LLMThreadBase

        ''' <summary>
        ''' Creates a new Thread on the Assistant Platform.
        ''' </summary>
        ''' <param name="llmConfig">Config settings for the Large language model</param>
        ''' <returns>A GPTThread object</returns>
        Public Overloads Shared Function GetThread(ByVal llmConfig As LLMConfig) As GPTThread

            ' The async call runs on the thread pool so that blocking in Wait does not hold a
            ' captured synchronization context the awaits would need to resume on. A timeout only
            ' stops the wait: the request keeps running and is not cancelled. A fault inside the
            ' task is rethrown here as an AggregateException.
            Dim _task = Task.Run(Function() GetThreadAsync(llmConfig))
            If _task.Wait(llmConfig.TimeOut) Then
                Return _task.Result
            Else
                ' On timeout the caller gets Nothing rather than a thread, so the result must be
                ' checked before use.
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Adds a message to the Thread
        ''' </summary>
        ''' <param name="message">Message object to be added</param>
        ''' <returns>Boolean</returns>
        Protected Overrides Function AddMessage(ByVal message As MessageObject, ByVal llmConfig As LLMConfig) As Boolean

            Dim _task = Task.Run(Function() AddMessageAsync(message, llmConfig))
            If _task.Wait(llmConfig.TimeOut) Then
                Return _task.Result
            Else
                ' A timeout and a service error both come back as False.
                Return False
            End If
        End Function
        ''' <summary>
        ''' Runs the thread
        ''' </summary>
        ''' <returns>The run ID</returns>
        Public Overrides Function RunThread(ByVal llmConfig As LLMConfig) As String

            Dim _task = Task.Run(Function() RunThreadAsync(llmConfig))
            If _task.Wait(llmConfig.TimeOut) Then
                Return _task.Result
            Else
                ' On timeout the error name is returned in place of a run ID, so callers must
                ' compare against GeneralAIConsts.Errors.TimeOut.ToString before using the value
                ' as an ID.
                Return GeneralAIConsts.Errors.TimeOut.ToString
            End If
        End Function

        ''' <summary>
        ''' Checks the thread status
        ''' </summary>
        ''' <returns>Run status string</returns>
        Public Overrides Function GetThreadStatus(ByVal runid As String, ByVal llmConfig As LLMConfig) As String

            Dim _task = Task.Run(Function() GetThreadStatusAsync(runid, llmConfig))
            If _task.Wait(llmConfig.TimeOut) Then
                Return _task.Result
            Else
                Return GeneralAIConsts.Errors.TimeOut.ToString
            End If
        End Function

        ''' <summary>
        ''' Gets the list of the Thread's message IDs from the locally stored list
        ''' </summary>
        ''' <returns>List of message IDs</returns>
        Public Overrides Function GetLocalMessageIDs() As List(Of String)
            ' This returns the thread's own list, not a copy, so changes by the caller alter the
            ' local message record.
            Return pMessages
        End Function

        ''' <summary>
        ''' Gets the list of Messages from the Thread
        ''' </summary>
        ''' <returns>String</returns>
        Public Overrides Function GetMessages(ByVal llmConfig As LLMConfig) As String

            Dim _task = Task.Run(Function() GetMessagesAsync(llmConfig))
            If _task.Wait(llmConfig.TimeOut) Then
                Return _task.Result
            Else
                Return GeneralAIConsts.Errors.TimeOut.ToString
            End If
        End Function

        ''' <summary>
        ''' Gets a message from the Thread matching the passed in messageid
        ''' </summary>
        ''' <returns>String</returns>
        Public Overrides Function GetMessageByID(ByVal messageid As String, ByVal llmConfig As LLMConfig) As String

            Dim _task = Task.Run(Function() GetMessageByIDAsync(messageid, llmConfig))
            If _task.Wait(llmConfig.TimeOut) Then
                Return _task.Result
            Else
                Return GeneralAIConsts.Errors.TimeOut.ToString
            End If
        End Function

        ''' <summary>
        ''' Checks if an uploaded file has been fully processed
        ''' </summary>
        ''' <returns>True or False value</returns>
        Public Overrides Function IsDocumentProcessed(ByVal fileid As String, ByVal llmConfig As LLMConfig) As Boolean

            Dim _task = Task.Run(Function() IsDocumentProcessedAsync(fileid, llmConfig))
            If _task.Wait(llmConfig.TimeOut) Then
                Return _task.Result
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Gets the list of Messages from the Thread
        ''' </summary>
        ''' <returns>String</returns>
        Public Overrides Async Function GetMessagesAsync(ByVal llmConfig As LLMConfig) As Task(Of String)

            Dim httpClient = GeneralUtils.GetOpenAIHttpClient(llmConfig)

            ' Send GET request
            Dim response As HttpResponseMessage = Await httpClient.GetAsync(pThreadURI)
            ' Read the response
            Dim _responseString As String = Await response.Content.ReadAsStringAsync()

            ' Each call builds its own client. It is disposed only after the body has been read in
            ' full.
            httpClient.Dispose()

            ' Parse response using JSON.NET
            Dim responseJson = JsonConvert.DeserializeObject(_responseString)

            ' Access the ID directly
            Dim dataArray As JArray = responseJson("data")
            Dim dataTokens As JToken() = dataArray.ToArray()
            ' An empty data array makes this index throw.
            Return dataTokens(0)("id")

        End Function

        ''' <summary>
        ''' Gets a message from the Thread matching the passed in messageid
        ''' </summary>
        ''' <returns>String</returns>
        Public Overrides Async Function GetMessageByIDAsync(ByVal messageid As String, ByVal llmConfig As LLMConfig) As Task(Of String)

            Dim httpClient = GeneralUtils.GetOpenAIHttpClient(llmConfig)

            ' Send GET request
            Dim response As HttpResponseMessage = Await httpClient.GetAsync(pThreadURI & "/" & messageid)
            Dim _responseString As String = Await response.Content.ReadAsStringAsync()

            httpClient.Dispose()

            ' Parse response using JSON.NET
            Dim responseJson = JsonConvert.DeserializeObject(_responseString)

            Dim _txt As Object

            ' An error body, an empty content or a content that is not text gives No_Response.
            _txt = responseJson.SelectToken("content[0].text.value")

            If _txt Is Nothing Then
                Return GeneralAIConsts.Errors.No_Response.ToString
            Else
                Return _txt

            End If

        End Function


        ''' <summary>
        ''' Checks if an uploaded file has been fully processed
        ''' </summary>
        ''' <returns>True or False value</returns>
        Public Overrides Async Function IsDocumentProcessedAsync(ByVal fileid As String, ByVal llmConfig As LLMConfig) As Task(Of Boolean)

            Dim clientinstance = GeneralUtils.GetHttpClient(llmConfig)

            ' HttpClient only accepts a Timeout change before its first request, so this must stay
            ' ahead of GetAsync.
            clientinstance.Timeout = TimeSpan.FromMinutes(2)

            ' Send GET request
            Dim response As HttpResponseMessage = Await clientinstance.GetAsync(OpenAIConsts.FileActionEndpoint.Replace("{file_id}", fileid))

            LogHandler.LogInfo(GetType(AzureGPTThread), "Polling Document: " & response.Content.ReadAsStringAsync().Result)
            clientinstance.Dispose()

            Return JsonConvert.DeserializeObject(Await response.Content.ReadAsStringAsync())("status") = "processed"

        End Function

        '''<summary> Create a new Thread</summary>
        '''<returns>Returns a new GPTThread instance</returns>
        Public Overloads Shared Async Function GetThreadAsync(ByVal llmConfig As LLMConfig) As Task(Of GPTThread)

            Dim httpClient = GeneralUtils.GetOpenAIHttpClient(llmConfig)

            ' This overwrites EndPoint on the caller's config object, so anything sharing that
            ' config sees the threads endpoint afterwards.
            llmConfig.EndPoint = OpenAIConsts.ThreadEndpoint

            ' Post Content to the API
            Dim response As HttpResponseMessage = Await httpClient.PostAsync(llmConfig.EndPoint, New StringContent(""))

            Dim responseString = Await response.Content.ReadAsStringAsync()

            httpClient.Dispose()

            Dim newthread = New GPTThread

            newthread.ID = JsonConvert.DeserializeObject(responseString)("id")
            ' An error body has no id: the caller gets Nothing, as on a timeout.
            If newthread.ID Is Nothing Then Return Nothing
            ' Every message call on this thread uses this URI, so it has to be set as soon as the
            ' ID is known.
            newthread.pThreadURI = OpenAIConsts.MessageEndpoint.Replace("{thread_id}", newthread.ID)
            ' The list must exist before AddMessage runs, since that method appends to it.
            newthread.pMessages = New List(Of String)

            Return newthread

        End Function

        '''<summary>Add a message to the thread - Asynchronous method</summary>
        '''<param name="message">The message to be added to the thread</param>
        '''<returns>Returns boolean to indicate if the method was successful or not</returns>
        Protected Async Overrides Function AddMessageAsync(ByVal message As MessageObject, ByVal llmConfig As LLMConfig) As Task(Of Boolean)

            Dim httpClient = GeneralUtils.GetOpenAIHttpClient(llmConfig)
            Dim _messageJson = JsonConvert.SerializeObject(message)
            Dim _messageContent = New StringContent(_messageJson, Text.Encoding.UTF8, "application/json")

            ' Send the POST request
            Dim response As HttpResponseMessage = Await httpClient.PostAsync(pThreadURI, _messageContent)

            ' Handle the response
            Dim responseString As String = Await response.Content.ReadAsStringAsync()

            httpClient.Dispose()

            Dim responseObject = JsonConvert.DeserializeObject(responseString)

            If responseObject.ContainsKey("error") Then
                LogHandler.LogError(GetType(GPTThread), "Error Adding a message to the Thread:" &
                                vbCrLf & "DEBUGINFO: " &
                                vbCrLf & "URI: " & vbTab & pThreadURI &
                                vbCrLf & "Error:" & vbTab & responseObject("error").ToString)
                Return False
            End If

            pMessages.Add(responseObject("id"))

            Return True

        End Function

        '''<summary> Run the thread - Asynchronous method</summary>
        '''<returns>Returns the run ID, or the error response</returns>
        Public Overrides Async Function RunThreadAsync(ByVal llmConfig As LLMConfig) As Task(Of String)

            Dim httpClient = GeneralUtils.GetOpenAIHttpClient(llmConfig)
            Dim _asstmessage = New Assistant(llmConfig.AssistantID)
            Dim _messageJson = JsonConvert.SerializeObject(_asstmessage)
            Dim _messageContent = New StringContent(_messageJson, Text.Encoding.UTF8, "application/json")
            ' The run is started for the assistant named in the config, on the thread identified
            ' by ID.
            Dim runurl = OpenAIConsts.ThreadRunEndpoint.Replace("{thread_id}", ID)

            ' Send the POST request
            Dim response As HttpResponseMessage = Await httpClient.PostAsync(runurl, _messageContent)

            ' Handle the response
            Dim responseString As String = Await response.Content.ReadAsStringAsync()

            httpClient.Dispose()

            Dim responseObject = JsonConvert.DeserializeObject(responseString)

            If responseObject.ContainsKey("error") Then
                LogHandler.LogError(GetType(GPTThread), "RunThread Error: " & vbCrLf & responseObject("error").ToString)
                ' On error the whole response JSON is returned in place of a run ID, so the result
                ' cannot be used as an ID without checking.
                Return responseObject.ToString
            End If

            Return responseObject("id")

        End Function


        '''<summary> Get the thread status - Asynchronous method</summary>
        '''<returns>Returns the run status</returns>
        Public Overrides Async Function GetThreadStatusAsync(ByVal runID As String, ByVal llmConfig As LLMConfig) As Task(Of String)

            Dim httpClient = GeneralUtils.GetOpenAIHttpClient(llmConfig)
            ' Both IDs are placed directly into the path. An empty run ID yields the runs
            ' collection URL rather than a single run.
            Dim _threadurl = OpenAIConsts.ThreadRunResultEndpoint.Replace("{thread_id}", Me.ID).Replace("{run_id}", runID)

            Dim response As HttpResponseMessage = Await httpClient.GetAsync(_threadurl)

            ' Handle the response
            Dim responseString As String = Await response.Content.ReadAsStringAsync()

            httpClient.Dispose()

            ' A response with no status field yields Nothing here.
            Return JsonConvert.DeserializeObject(responseString)("status")

        End Function


    End Class



End Namespace
