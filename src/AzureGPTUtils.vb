' Uploads files to and deletes files from an Azure file endpoint, with blocking and async
' variants. The blocking wrappers run the async methods on the thread pool and wait up to
' llmConfig.TimeOut milliseconds; if that runs out they return the name of Errors.TimeOut in place
' of a result. An upload sends a multipart form with the purpose and the file bytes and returns
' the "id" from the JSON reply. A delete puts the file id into the action URL and returns the raw
' reply body. Each request gets a client from GeneralUtils.GetHttpClient and disposes it after
' reading the reply.
Imports System.IO
Imports System.Net
Imports System.Net.Http.Headers
Imports System.Threading
Imports TORTERIO.LLMConnector.GeneralAIConsts
Imports TORTERIO.LLMConnector.GeneralConsts
Imports TORTERIO.LLMConnector.Utils.GeneralUtils
Imports Newtonsoft.Json

Public Class AzureGPTUtils
    Public Shared Function UploadFileFromPath(purpose As UploadPurposes, filepath As String, mediatype As MediaTypeHeaderValue, filename As String, llmConfig As LLMConfig) As String
        Dim fileUploadTask = Task(Of String).Run(Function() UploadFileFromPathAsync(purpose, filepath, mediatype, filename, llmConfig))
        ' Wait takes milliseconds and does not stop the task, so a timed-out upload can still
        ' finish in the background; a faulted task makes Wait throw an AggregateException instead
        ' of returning.
        If fileUploadTask.Wait(llmConfig.TimeOut) Then
            Return fileUploadTask.Result
        Else
            Return Errors.TimeOut.ToString()
        End If

    End Function
    Public Shared Function UploadFile(purpose As UploadPurposes, filecontent As Byte(), mediatype As MediaTypeHeaderValue, filename As String, llmConfig As LLMConfig) As String
        Dim fileUploadTask = Task(Of String).Run(Function() UploadFileAsync(purpose, filecontent, mediatype, filename, llmConfig))
        If fileUploadTask.Wait(llmConfig.TimeOut) Then
            Return fileUploadTask.Result
        Else
            Return Errors.TimeOut.ToString()
        End If
    End Function

    Public Shared Function DeleteFile(fileId As String, llmConfig As LLMConfig) As String
        Dim deleteTask = Task(Of String).Run(Function() DeleteFileAsync(fileId, llmConfig))
        If deleteTask.Wait(llmConfig.TimeOut) Then
            Return deleteTask.Result
        Else
            Return Errors.TimeOut.ToString()

        End If
    End Function

    Public Shared Async Function UploadFileFromPathAsync(purpose As UploadPurposes, filepath As String, mediatype As MediaTypeHeaderValue, filename As String, llmConfig As LLMConfig) As Task(Of String)
        ' The whole file is read into memory before the request is built.
        Dim filecontent As Byte() = IO.File.ReadAllBytes(filepath)
        Return Await UploadFileAsync(purpose, filecontent, mediatype, filename, llmConfig)

    End Function

    Public Shared Async Function UploadFileAsync(purpose As UploadPurposes, filecontent As Byte(), mediatype As MediaTypeHeaderValue, filename As String, llmConfig As LLMConfig) As Task(Of String)
        Dim multipartFormData As New Http.MultipartFormDataContent()
        ' The form field carries the enum member's name, not its number.
        multipartFormData.Add(New Http.StringContent(purpose.ToString()), "purpose")
        Dim file As New Http.ByteArrayContent(filecontent)
        file.Headers.ContentType = mediatype
        ' The filename becomes the file part's disposition filename, separate from the local path.
        multipartFormData.Add(file, "file", filename)

        Dim client As Http.HttpClient = GeneralUtils.GetHttpClient(llmConfig)
        ' This fixed two-minute limit is separate from llmConfig.TimeOut, so a blocking wrapper
        ' can give up before or after it.
        client.Timeout = TimeSpan.FromMilliseconds(120000)  ' Set with appropriate timeout for the file size
        ' The URL is plain concatenation of endpoint, path constant and api-version constant, so
        ' they must join with no extra separators.
        Dim response As Http.HttpResponseMessage = Await client.PostAsync(llmConfig.EndPoint + AzureAIConsts.FileEndpoint + AzureAIConsts.ApiVersion, multipartFormData)

        Dim responseContent As String = Await response.Content.ReadAsStringAsync()
        client.Dispose()

        ' Untyped deserialization yields a JSON object indexed late-bound; the "id" is read
        ' whatever the HTTP status.
        Return JsonConvert.DeserializeObject(responseContent)("id")

    End Function

    Public Shared Async Function DeleteFileAsync(fileId As String, llmConfig As LLMConfig) As Task(Of String)
        Dim client As Http.HttpClient = GeneralUtils.GetHttpClient(llmConfig)
        ' The "{file_id}" placeholder in the action path is replaced with the given id.
        Dim postUrl As String = llmConfig.EndPoint + AzureAIConsts.FileActionEndpoint.Replace("{file_id}", fileId) + AzureAIConsts.ApiVersion
        Dim response As System.Net.Http.HttpResponseMessage = Await client.DeleteAsync(postUrl)
        Dim responseBody As String = Await response.Content.ReadAsStringAsync()
        client.Dispose()
        ' Unlike the upload, the reply is returned as unparsed JSON text.
        Return responseBody

    End Function
End Class
