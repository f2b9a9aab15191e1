Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class OpenAIUtils
    ''' <summary>
    ''' Uploads a file from the specified filepath to OpenAI, with the specified purpose and returns the generated id of the file from openai
    ''' </summary>
    ''' <param name="purpose"></param>
    ''' <param name="filepath"></param>
    ''' <param name="mediatype"></param>
    ''' <param name="filename"></param>
    ''' <param name="llmConfig"></param>
    ''' <returns></returns>
    Public Shared Function UploadFileFromPath(purpose As UploadPurposes,
                                              filepath As String,
                                              mediatype As MediaTypeHeaderValue,
                                              filename As String,
                                              llmConfig As LLMConfig) As String
        ' Task.Run runs the async upload on the thread pool, so blocking on it here does not need
        ' the caller's synchronization context to be free.
        Dim uploadTask As Task(Of String) = Task.Run(Function() UploadFileFromPathAsync(purpose, filepath, mediatype, filename, llmConfig))

        If uploadTask.Wait(llmConfig.TimeOut) Then
            ' If the upload faulted, Result rethrows the error wrapped in an AggregateException,
            ' for example a missing file in the path variant.
            Return uploadTask.Result
        Else
            ' A timeout does not cancel the upload; it keeps running and may still create the
            ' file. Callers get either a file id or this error name, both as strings.
            Return GeneralAIConsts.Errors.TimeOut.ToString()
        End If
    End Function
    ''' <summary>
    ''' Uploads the filecontent to OpenAI, with the specified purpose and returns the generated id of the file from openai
    ''' </summary>
    ''' <param name="purpose"></param>
    ''' <param name="filecontent"></param>
    ''' <param name="mediatype"></param>
    ''' <param name="filename"></param>
    ''' <param name="llmConfig"></param>
    ''' <returns></returns>
    Public Shared Function UploadFile(purpose As UploadPurposes,
                                      filecontent As Byte(),
                                      mediatype As MediaTypeHeaderValue,
                                      filename As String,
                                      llmConfig As LLMConfig) As String
        Dim uploadTask As Task(Of String) = Task.Run(Function() UploadFileAsync(purpose, filecontent, mediatype, filename, llmConfig))

        If uploadTask.Wait(llmConfig.TimeOut) Then
            Return uploadTask.Result
        Else
            Return GeneralAIConsts.Errors.TimeOut.ToString()
        End If
    End Function
    ''' <summary>
    ''' Deletes the file with the given file ID from OpenAI.
    ''' </summary>
    ''' <param name="fileId"></param>
    ''' <param name="llmConfig"></param>
    ''' <returns></returns>
    Public Shared Function DeleteFile(fileId As String, llmConfig As LLMConfig) As String

        Dim deleteFileTask As Task(Of String) = Task.Run(Function() DeleteFileAsync(fileId, llmConfig))

        If deleteFileTask.Wait(llmConfig.TimeOut) Then
            Return deleteFileTask.Result
        Else
            Return GeneralAIConsts.Errors.TimeOut.ToString()
        End If
    End Function
    ''' <summary>
    ''' Retrieves previously created VectorStores
    ''' </summary>
    ''' <returns></returns>
    Public Shared Function GetVectorStores(llmConfig As LLMConfig)
        Dim client As HttpClient = GeneralUtils.GetOpenAIHttpClient(llmConfig)

        Dim getStoresTask As Task(Of String) = Task.Run(
            Async Function() As Task(Of String)
                Dim response As HttpResponseMessage = Await client.GetAsync(OpenAIConsts.VectorStoreEndpoint)
                Dim responseBody As String = Await response.Content.ReadAsStringAsync()
                client.Dispose()
                Return responseBody
            End Function)

        ' Result blocks with no time limit, unlike the upload and delete wrappers.
        Dim deserializedResult As Object = JsonConvert.DeserializeObject(getStoresTask.Result)

        ' Only the "data" element of the response is returned, and it is meant as the input of
        ' DeleteVectorStores.
        Return deserializedResult("data")
    End Function

    ''' <summary>
    ''' Deletes a list of VectorStores from OPenAI
    ''' </summary>
    ''' <param name="data"></param>
    Public Shared Sub DeleteVectorStores(llmConfig As LLMConfig, data As JArray)
        Dim client As HttpClient = GeneralUtils.GetOpenAIHttpClient(llmConfig)

        ' Stores are deleted one at a time, because Result waits for each request before the next
        ' one starts. One client serves every request.
        For Each singleentry In data
            Dim vectorstore As Object = singleentry

            Console.WriteLine(vectorstore)

            Dim deleteStoreTask As Task(Of String) = Task.Run(
            Async Function() As Task(Of String)
                Dim response As HttpResponseMessage = Await client.DeleteAsync(OpenAIConsts.VectorStoreEndpoint & $"/{vectorstore("id")}")
                Dim responseBody As String = Await response.Content.ReadAsStringAsync()

                Return responseBody
            End Function)

            Dim deletedResult As Object = JsonConvert.DeserializeObject(deleteStoreTask.Result)

            ' A store the service reports as not deleted is written out, and the loop moves on to
            ' the next store.
            If Not CBool(deletedResult("deleted")) Then
                Console.WriteLine("Failed to Delete:     " + vectorstore.ToString())
            End If
        Next
        client.Dispose()
    End Sub

    ''' <summary>
    ''' Uploads a file from the specified filepath to OpenAI, with the specified purpose and returns the generated id of the file from openai
    ''' </summary>
    ''' <param name="purpose"></param>
    ''' <param name="filepath"></param>
    ''' <param name="mediatype"></param>
    ''' <param name="filename"></param>
    ''' <param name="llmConfig"></param>
    ''' <returns></returns>
    Public Shared Async Function UploadFileFromPathAsync(purpose As UploadPurposes,
                                                        filepath As String,
                                                        mediatype As MediaTypeHeaderValue,
                                                        filename As String,
                                                        llmConfig As LLMConfig) As Task(Of String)
        ' The whole file is read into memory before the upload starts.
        Dim filecontent() As Byte = System.IO.File.ReadAllBytes(filepath)
        Return Await UploadFileAsync(purpose, filecontent, mediatype, filename, llmConfig)
    End Function
    ''' <summary>
    ''' Asynchronously uploads the filecontent to OpenAI, with the specified purpose and returns the generated id of the file from openai
    ''' </summary>
    ''' <param name="purpose"></param>
    ''' <param name="filecontent"></param>
    ''' <param name="mediatype"></param>
    ''' <param name="filename"></param>
    ''' <param name="llmConfig"></param>
    ''' <returns></returns>
    Public Shared Async Function UploadFileAsync(purpose As UploadPurposes,
                                            filecontent As Byte(),
                                            mediatype As MediaTypeHeaderValue,
                                            filename As String,
                                            llmConfig As LLMConfig) As Task(Of String)
        '1. Prepare upload
        Dim formData As New MultipartFormDataContent
        ' The enum member name is sent as the purpose value, so member names must match the values
        ' the service accepts.
        formData.Add(New StringContent(purpose.ToString()), "purpose")
        Dim byteContent As New ByteArrayContent(filecontent)
        byteContent.Headers.ContentType = mediatype
        ' The multipart part must be named "file", and filename is sent as the file name of that
        ' part.
        formData.Add(byteContent, "file", filename)

        Dim client As HttpClient = GeneralUtils.GetHttpClient(llmConfig)
        ' 120000 ms is 2 minutes. This HTTP limit is separate from llmConfig.TimeOut in the
        ' blocking wrappers, and whichever runs out first applies.
        client.Timeout = TimeSpan.FromMilliseconds(120000)

        Dim response As HttpResponseMessage = Await client.PostAsync(OpenAIConsts.FileEndpoint, formData)
        Dim responseBody As String = Await response.Content.ReadAsStringAsync()
        client.Dispose()

        ' This is the "id" field of the response; a response without that field does not yield an
        ' id.
        Return JsonConvert.DeserializeObject(responseBody)("id")
    End Function
    ''' <summary>
    ''' Asynchronously deletes the file with the given file ID from OpenAI.
    ''' </summary>
    ''' <param name="fileId"></param>
    ''' <param name="llmConfig"></param>
    ''' <returns></returns>
    Public Shared Async Function DeleteFileAsync(fileId As String, llmConfig As LLMConfig) As Task(Of String)
        Dim client As HttpClient = GeneralUtils.GetOpenAIHttpClient(llmConfig)
        ' The fileId is placed straight into the URL path. The raw response body is returned
        ' without being parsed.
        Dim response As HttpResponseMessage = Await client.DeleteAsync(OpenAIConsts.FileActionEndpoint.Replace("{file_id}", fileId))
        Dim responseBody As String = Await response.Content.ReadAsStringAsync()
        client.Dispose()

        Return responseBody
    End Function

End Class
