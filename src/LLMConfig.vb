' Holds the settings for one model connection, and CreateLLMConfig copies its arguments into a new
' instance. The upload and delete wrappers read TimeOut as milliseconds.
Imports System.Runtime.CompilerServices
Imports TORTERIO.LLMConnector.GeneralAIConsts

Public Class LLMConfig
    Public Property ApiKey As String
    Public Property Provider As Provider
    Public Property EndPoint As String
    Public Property AssistantID As String
    Public Property TimeOut As Integer

    Public Property ModelName As String

    ''' <summary>
    ''' Returns a new LLMConfig object
    ''' </summary>
    ''' <returns>LLMConfig</returns>
    Public Shared Function CreateLLMConfig(provider As String, apiKey As String, endPoint As String, assistantID As String, timeOut As Integer, modelname As String) As LLMConfig
        Dim config As New LLMConfig()

        config.ApiKey = apiKey
        config.EndPoint = endPoint
        config.AssistantID = assistantID
        config.TimeOut = timeOut
        config.ModelName = modelname

        ' IsDefined with a string matches member names exactly and case-sensitively; any other
        ' text leaves Provider at its default value.
        If [Enum].IsDefined(GetType(Provider), provider) Then
            config.Provider = [Enum].Parse(GetType(Provider), provider)
        End If

        Return config


    End Function


End Class
