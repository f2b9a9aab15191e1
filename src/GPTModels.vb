Imports System.Net.Http.Headers
Imports System.Net.Http
Imports System.Reflection.Emit
Imports Newtonsoft.Json
Imports System
Imports TORTERIO.XMLStructure
''' <summary>
''' Contains a list of GPT Models from OPENAI
''' </summary>
Public Structure GPTModels
    ''' <summary>
    ''' These are OpenAI model identifier strings, not display names.
    ''' </summary>
    Const GPT4O As String = "gpt-4o"
    Const GPT35 As String = "gpt-3.5-turbo"
    Const GPT4M As String = "gpt-4o-mini"
End Structure
