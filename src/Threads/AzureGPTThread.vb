Option Explicit On

Imports System.Net.Http
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace Threads


    Partial Public Class AzureGPTThread
        Inherits LLMThreadBase

        ''' <summary>
        ''' Creates a new Azure Thread
        ''' </summary>
        Public Overloads Shared Function GetThread(llmConfig As LLMConfig) As AzureGPTThread
            ' The async call runs on the thread pool so the blocking Wait below does not deadlock
            ' on a captured synchronization context. The same pattern is used by every blocking
            ' wrapper in this class.
            Dim res = Task.Run(Function()
                                   Return GetThreadAsync(llmConfig)
                               End Function)
            ' A timed-out Wait does not cancel the request. Nothing is returned here, when no
            ' endpoint is configured and when the service answers with an error.
            If res.Wait(llmConfig.TimeOut) Then
                Return res.Result
            Else
                ' If the timeout occurs, handle accordingly (e.g., return null or throw an exception)
                Return Nothing
            End If
        End Function

        ''' <summary>
        ''' Add a user message to the thread
        ''' </summary>
        Protected Overrides Function AddMessage(message As MessageObject, llmConfig As LLMConfig) As Boolean
            Dim res = Task.Run(Function()
                                   Return AddMessageAsync(message, llmConfig)
                               End Function)
            If res.Wait(llmConfig.TimeOut) Then
                Return res.Result
            Else
                ' If the timeout occurs, handle accordingly (e.g., return null or throw an exception)
                Return False
            End If
        End Function

        Public Overrides Function RunThread(llmConfig As LLMConfig) As String
            Dim res = Task.Run(Function()
                                   Return RunThreadAsync(llmConfig)
                               End Function)
            If res.Wait(llmConfig.TimeOut) Then
                ' On timeout the error name is returned through the same string channel as a run
                ' id.
                Return res.Result
            Else
                ' If the timeout occurs, handle accordingly (e.g., return null or throw an exception)
                Return GeneralAIConsts.Errors.TimeOut.ToString
            End If
        End Function

        Public Overrides Function GetThreadStatus(runid As String, llmConfig As LLMConfig) As String
            Dim res = Task.Run(Function()
                                   Return GetThreadStatusAsync(runid, llmConfig)
                               End Function)
            If res.Wait(llmConfig.TimeOut) Then
                Return res.Result
            Else
                ' If the timeout occurs, handle accordingly (e.g., return null or throw an exception)
                Return GeneralAIConsts.Errors.TimeOut.ToString
            End If
        End Function

        Public Overrides Function GetLocalMessageIDs() As System.Collections.Generic.List(Of String)
            ' This returns the live list, not a copy, so changes by the caller affect this thread.
            Return pMessages
        End Function

        Public Overrides Function GetMessages(llmConfig As LLMConfig) As String
            Dim res = Task.Run(Function()
                                   Return GetMessagesAsync(llmConfig)
                               End Function)
            If res.Wait(llmConfig.TimeOut) Then
                Return res.Result
            Else
                ' If the timeout occurs, handle accordingly (e.g., return null or throw an exception)
                Return GeneralAIConsts.Errors.TimeOut.ToString
            End If
        End Function

        Public Overrides Function GetMessageByID(messageid As String, llmConfig As LLMConfig) As String
            Dim res = Task.Run(Function()
                                   Return GetMessageByIDAsync(messageid, llmConfig)
                               End Function)
            If res.Wait(llmConfig.TimeOut) Then
                Return res.Result
            Else
                ' If the timeout occurs, handle accordingly (e.g., return null or throw an exception)
                Return GeneralAIConsts.Errors.TimeOut.ToString
            End If
        End Function

        Public Overrides Function IsDocumentProcessed(fileid As String, llmConfig As LLMConfig) As Boolean
            Dim res = Task.Run(Function()
                                   Return IsDocumentProcessedAsync(fileid, llmConfig)
                               End Function)
            If res.Wait(llmConfig.TimeOut) Then
                Return res.Result
            Else
                ' If the timeout occurs, handle accordingly (e.g., return null or throw an exception)
                Return False
            End If
        End Function

        Public Function GetMessageEndpointURL() As String
            Return GetMessageEndpointURL(Me.pThreadURI, Me.ID)
        End Function

        Public Function GetThreadRunEndpointURL(provideruri As String) As String
            Return GetThreadRunEndpointURL(provideruri, Me.ID)
        End Function

        Public Function GetThreadRunResultEndpointURL(provideruri As String, runID As String) As String
            Return GetThreadResultEndpointURL(provideruri, Me.ID, runID)
        End Function

        Public Function GetThreadEndpointURL() As String
            Return GetThreadEndpointURL(Me.pThreadURI)
        End Function

        Public Shared Function GetMessageEndpointURL(ByVal uri As String, id As String) As String
            ' Replace applies only to the path, not to uri. For example, uri "base/" and id
            ' "t1" give "base/threads/t1/messages?api-version=2024-07-01-preview". uri must end
            ' with "/".
            Return uri + AzureAIConsts.MessageEndpointPath.Replace("{thread_id}", id) + AzureAIConsts.ApiVersion
        End Function


        Public Shared Function GetThreadRunEndpointURL(ByVal uri As String, id As String) As String
            Return uri + AzureAIConsts.ThreadRunEndpointPath.Replace("{thread_id}", id) + AzureAIConsts.ApiVersion
        End Function

        Public Shared Function GetThreadEndpointURL(ByVal uri As String) As String
            Return uri + AzureAIConsts.ThreadEndpointPath + AzureAIConsts.ApiVersion
        End Function

        Public Shared Function GetThreadResultEndpointURL(ByVal uri As String, threadID As String, runID As String) As String
            Return uri + AzureAIConsts.ThreadRunResultEndpointPath.Replace("{thread_id}", threadID).Replace("{run_id}", runID) + AzureAIConsts.ApiVersion
        End Function

        Public Overrides Async Function GetMessagesAsync(llmConfig As LLMConfig) As Task(Of String)
            ' Each call creates its own client and disposes it after the body has been read.
            Dim httpClient = GeneralUtils.GetHttpClient(llmConfig)

            ' Send the GET request
            Dim response As HttpResponseMessage = Await httpClient.GetAsync(pThreadURI + AzureAIConsts.ApiVersion)

            ' Read the response content as a string
            Dim responseContent As String = Await response.Content.ReadAsStringAsync()

            ' Close the HttpClient
            httpClient.Dispose()

            Dim json = JsonConvert.DeserializeObject(responseContent)
            Dim jsonArray As JArray = json("data")

            Dim jsonObjects = jsonArray.ToArray()

            ' Only the id of the first entry in "data" is returned. An empty array throws here,
            ' and the blocking wrapper rethrows it from res.Result as an AggregateException.
            Return jsonObjects(0)("id")

        End Function

        Public Overrides Async Function GetMessageByIDAsync(messageid As String, llmConfig As LLMConfig) As Task(Of String)
            Dim httpClient = GeneralUtils.GetHttpClient(llmConfig)

            Dim response As HttpResponseMessage = Await httpClient.GetAsync(pThreadURI + "/" + messageid + AzureAIConsts.ApiVersion)

            ' Read the response content as a string
            Dim responseContent As String = Await response.Content.ReadAsStringAsync()

            ' Close the HttpClient
            httpClient.Dispose()

            Dim json = JsonConvert.DeserializeObject(responseContent)

            ' An error body, an empty "content" or a content that is not text gives No_Response.
            Dim content = json.SelectToken("content[0].text.value")

            If content Is Nothing Then
                Return GeneralAIConsts.Errors.No_Response.ToString
            End If

            Return content
        End Function

        Public Overrides Async Function IsDocumentProcessedAsync(fileid As String, llmConfig As LLMConfig) As Task(Of Boolean)
            Dim httpClient = GeneralUtils.GetHttpClient(llmConfig)

            ' The request may take up to 120000 ms (2 minutes), but the blocking wrapper can give
            ' up sooner on llmConfig.TimeOut. The request then keeps running and its result is
            ' discarded.
            httpClient.Timeout = TimeSpan.FromMilliseconds(120000)

            Dim response As HttpResponseMessage = Await httpClient.GetAsync(llmConfig.EndPoint + AzureAIConsts.FileActionEndpoint.Replace("{file_id}", fileid) + AzureAIConsts.ApiVersion)

            LogHandler.LogInfo(GetType(AzureGPTThread), "Polling Document: " + response.Content.ReadAsStringAsync().Result)
            httpClient.Dispose()

            Return JsonConvert.DeserializeObject(Await response.Content.ReadAsStringAsync())("status") = "processed"

        End Function

        Public Shared Async Function GetThreadAsync(llmConfig As LLMConfig) As Task(Of AzureGPTThread)
            ' Without an endpoint no request is sent.
            If llmConfig.EndPoint Is Nothing Then Return Nothing

            Dim httpClient = GeneralUtils.GetHttpClient(llmConfig)

            Dim response As HttpResponseMessage = Await httpClient.PostAsync(GetThreadEndpointURL(llmConfig.EndPoint), New StringContent(""))

            ' Read the response content as a string
            Dim responseContent As String = Await response.Content.ReadAsStringAsync()

            ' Close the HttpClient
            httpClient.Dispose()

            ' A response without "id", such as an error body, gives Nothing, as a timeout does.
            Dim thread = New AzureGPTThread With {
                .ID = JsonConvert.DeserializeObject(responseContent)("id")
            }
            If thread.ID Is Nothing Then Return Nothing

            ' pThreadURI holds the messages URL without the api-version query; every caller
            ' appends it, and GetMessageByIDAsync inserts "/" plus the message id first.
            thread.pThreadURI = llmConfig.EndPoint + AzureAIConsts.MessageEndpointPath.Replace("{thread_id}", thread.ID)

            thread.pMessages = New List(Of String)

            Return thread
        End Function

        Protected Overrides Async Function AddMessageAsync(message As MessageObject, llmConfig As LLMConfig) As Task(Of Boolean)
            Dim httpClient = GeneralUtils.GetHttpClient(llmConfig)

            ' Serialize the MessageObject to JSON
            Dim jsonPayload As String = JsonConvert.SerializeObject(message)

            ' Create HttpContent with the JSON payload
            Dim content As New StringContent(jsonPayload, Encoding.UTF8, "application/json")

            ' Send the POST request
            Dim response As HttpResponseMessage = Await httpClient.PostAsync(Me.pThreadURI + AzureAIConsts.ApiVersion, content)

            ' Read the response content as a string
            Dim responseContent As String = Await response.Content.ReadAsStringAsync()

            ' Close the HttpClient
            httpClient.Dispose()

            Dim json = JsonConvert.DeserializeObject(responseContent)

            ' Return the response content
            If json.ContainsKey("error") Then
                LogHandler.LogError(GetType(GPTThread), "Error Adding a message to the Thread:" + vbCrLf +
                                      "DEBUGINFO: " + vbCrLf +
                                      "URI: " + vbTab + Me.pThreadURI + vbCrLf +
                                      "Error:" + vbTab + json("error").ToString)
                Return False
            End If

            Me.pMessages.Add(json("id"))

            Return True
        End Function

        Public Overrides Async Function RunThreadAsync(llmConfig As LLMConfig) As Task(Of String)
            Dim httpClient = GeneralUtils.GetHttpClient(llmConfig)

            Dim newRun = New ThreadRunObject(llmConfig.AssistantID, llmConfig.ModelName)

            ' Serialize the ThreadRunObject to JSON
            Dim jsonPayload As String = JsonConvert.SerializeObject(newRun)

            ' Create HttpContent with the JSON payload
            Dim content As New StringContent(jsonPayload, Encoding.UTF8, "application/json")

            ' Send the POST request
            Dim RunEndPoint = Me.GetThreadRunEndpointURL(llmConfig.EndPoint)
            Dim response As HttpResponseMessage = Await httpClient.PostAsync(RunEndPoint, content)

            ' Read the response content as a string
            Dim responseContent As String = Await response.Content.ReadAsStringAsync()

            ' Close the HttpClient
            httpClient.Dispose()

            Dim json = JsonConvert.DeserializeObject(responseContent)

            ' Return the response content
            If json.ContainsKey("error") Then
                Console.WriteLine(json("error"))
                ' On a service error the whole JSON body is returned in place of a run id, so
                ' callers must tell an error text apart from an id.
                Return json.ToString
            End If

            Return json("id")

        End Function

        Public Overrides Async Function GetThreadStatusAsync(runID As String, llmConfig As LLMConfig) As Task(Of String)
            Dim httpClient = GeneralUtils.GetHttpClient(llmConfig)

            ' Send the GET request
            Dim RunEndPoint = Me.GetThreadRunResultEndpointURL(llmConfig.EndPoint, runID)
            Dim response As HttpResponseMessage = Await httpClient.GetAsync(RunEndPoint)

            ' Read the response content as a string
            Dim responseContent As String = Await response.Content.ReadAsStringAsync()

            ' Close the HttpClient
            httpClient.Dispose()

            ' The status token is converted to String on return. A body without "status" returns
            ' Nothing.
            Return JsonConvert.DeserializeObject(responseContent)("status")

        End Function
    End Class

End Namespace
