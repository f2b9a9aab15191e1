' Builds HTTP clients for each provider and routes file upload and delete calls to AzureGPTUtils
' or OpenAIUtils based on LLMConfig.Provider. Any other provider gets Nothing back. Raw model text
' is turned into JSON in steps: ClearOutput strips a json code fence via ClearMDOutput, then puts
' the parsed value into a JArray, which ProcessPromptOutput folds into a summary string and two
' keyword strings. All members are shared and keep no state.
Imports System.Net.Http
Imports Newtonsoft.Json.Linq

Public Class GeneralUtils

    ''' <summary>
    ''' Returns Nothing for providers other than OpenAI and AzureGPT, so callers must handle a
    ''' missing client.
    ''' </summary>
    Public Shared Function GetHttpClient(llmConfig As LLMConfig) As HttpClient
        Select Case llmConfig.Provider
            Case GeneralAIConsts.Provider.OpenAI
                Return GetOpenAIHttpClient(llmConfig)
            Case GeneralAIConsts.Provider.AzureGPT
                Return GetAzureHttpClient(llmConfig)
            Case Else
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' Azure authenticates with an api-key header, while OpenAI uses a Bearer token plus the
    ''' assistants v2 beta header; each call creates a new HttpClient.
    ''' </summary>
    Public Shared Function GetAzureHttpClient(aiconfig As LLMConfig) As HttpClient
        Dim client = New HttpClient()
        client.DefaultRequestHeaders.Add("api-key", aiconfig.ApiKey)
        Return client
    End Function

    Public Shared Function GetOpenAIHttpClient(aiconfig As LLMConfig) As HttpClient
        Dim client = New HttpClient()
        client.DefaultRequestHeaders.Add("Authorization", "Bearer " & aiconfig.ApiKey)
        client.DefaultRequestHeaders.Add("OpenAI-Beta", " assistants=v2")
        Return client
    End Function

    Public Shared Function DeserializeOutputJson(output As String) As Object
        Return Newtonsoft.Json.JsonConvert.DeserializeObject(output)
    End Function

    ''' <summary>
    ''' Reads the top-level "error" member through late binding and compares it with "true", so the
    ''' input must parse to JSON that can be indexed by name.
    ''' </summary>
    Public Shared Function CheckAIOutputIfError(aiOutput As String) As Boolean
        Return DeserializeOutputJson(aiOutput)("error") = "true"
    End Function


    ''' <summary>
    ''' Puts each accepted shape into a JArray: an array is returned as is, an object holding a
    ''' "dokumente" array yields that array, and any other object is wrapped in a one-element array.
    ''' Scalar JSON gives (Nothing, False).
    ''' </summary>
    Public Shared Function ClearOutput(aiOutput As String) As (JArray, Boolean)

        Dim adjustedOutput = ClearMDOutput(aiOutput)
        Dim outputObj = Newtonsoft.Json.JsonConvert.DeserializeObject(adjustedOutput)

        If TypeOf outputObj Is JArray Then
            Return (outputObj, True)
        ElseIf TypeOf outputObj Is JObject Then
            If outputObj.ContainsKey("dokumente") AndAlso TypeOf outputObj("dokumente") Is JArray Then
                Return (outputObj("dokumente"), True)
            Else
                Dim array As New JArray
                array.Add(outputObj)
                Return (array, True)
            End If
        End If

        Return (Nothing, False)
    End Function

    ''' <summary>
    ''' Only when the text starts with ```json does it drop those seven characters and the last
    ''' three, without checking that the text ends with ```; for example "```json[1]```" becomes
    ''' "[1]". Fenced text shorter than ten characters makes Substring throw.
    ''' </summary>
    Public Shared Function ClearMDOutput(aiOutput As String) As String
        Dim endString = "```"
        Dim startString = "```json"

        If aiOutput.StartsWith(startString) Then
            Return aiOutput.Substring(startString.Length,
                                      aiOutput.Length - (startString.Length + endString.Length))
        Else
            Return aiOutput
        End If

    End Function

    ''' <summary>
    ''' Appends each item's values per key with no separator, so two items with summaries "A" and
    ''' "B" give "AB". Every item must be a JObject, or CType throws.
    ''' </summary>
    Public Shared Function ProcessPromptOutput(output As JArray) As (Summary As String, Metadata As String, Metadata2 As String)
        Dim summary As String = ""
        Dim metadata As String = ""
        Dim metadata2 As String = ""
        For Each item In output
            Dim obj = CType(item, JObject)
            If obj.ContainsKey("zusammenfassung") Then
                summary = summary & obj("zusammenfassung").ToString()
            End If
            If obj.ContainsKey("schlagwörter") Then
                metadata = metadata & obj("schlagwörter").ToString()
            End If
            If obj.ContainsKey("schlagwörter2") Then
                metadata2 = metadata2 & obj("schlagwörter2").ToString()
            End If
        Next

        ' A lone ";" means no keywords, so it is cleared; keyword text containing "Vererben"
        ' anywhere is also discarded entirely.
        If metadata = ";" Then
            metadata = ""
        End If

        If metadata.Contains("Vererben") Then
            metadata = ""
        End If

        If metadata2 = ";" Then
            metadata2 = ""
        End If

        Return (summary, metadata, metadata2)
    End Function


    ''' <summary>
    ''' MediaType must be a valid header value, since Parse throws otherwise; unknown providers
    ''' return Nothing without uploading.
    ''' </summary>
    Public Shared Async Function UploadFileAsync(llmconfig As LLMConfig, doc As UploadDocConfig) As Task(Of String)

        Select Case llmconfig.Provider
            Case GeneralAIConsts.Provider.AzureGPT
                Return Await AzureGPTUtils.UploadFileAsync(doc.Purpose,
                                                           doc.FileData,
                                                           Net.Http.Headers.MediaTypeHeaderValue.Parse(doc.MediaType),
                                                           doc.FileName, llmconfig)
            Case GeneralAIConsts.Provider.OpenAI
                Return Await OpenAIUtils.UploadFileAsync(doc.Purpose,
                                                         doc.FileData,
                                                         Net.Http.Headers.MediaTypeHeaderValue.Parse(doc.MediaType),
                                                         doc.FileName, llmconfig)
            Case Else
        End Select

        Return Nothing

    End Function

    ''' <summary>
    ''' Returns the provider helper's string result, or Nothing when the provider is neither
    ''' AzureGPT nor OpenAI.
    ''' </summary>
    Public Shared Async Function DeleteFileAsync(llmconfig As LLMConfig, fileId As String) As Task(Of String)

        Select Case llmconfig.Provider
            Case GeneralAIConsts.Provider.AzureGPT
                Return Await AzureGPTUtils.DeleteFileAsync(fileId, llmconfig)
            Case GeneralAIConsts.Provider.OpenAI
                Return Await OpenAIUtils.DeleteFileAsync(fileId, llmconfig)
            Case Else
        End Select

        Return Nothing

    End Function


End Class
