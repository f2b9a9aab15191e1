' Builds LLM prompts by appending database choice lists, then turns the model's JSON answers back
' into lookup IDs and merges answers for several files into one JSON object. MakeWebPlanPrompt
' loads the stored prompt, and ReplacePlaceHolders appends a list for each token it finds. Lists
' use "(label;id)," pairs, the shape PrepareDataForClient splits on semicolons.
Imports System.Net.Http.Headers
Imports TORTERIO.LLMConnector.ChatCompletions
Imports TORTERIO.LLMConnector.Classes
Imports TORTERIO.LLMConnector.OpenAIClasses
Imports TORTERIO.XMLStructure
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class WebPlan

    Public Shared Function MakeWebPlanPrompt(ds As TORTERIODataSource, promptId As String) As String
        Dim result As String = Prompts.GetPromptByID(ds, promptId)
        Return ReplacePlaceHolders(ds, result)
    End Function


    ''' <summary>
    ''' BGH lookup lists are appended before the FirmenGewerk list; tokens are not removed, so each
    ''' list lands after the existing prompt text.
    ''' </summary>
    Private Shared Function ReplacePlaceHolders(ds As TORTERIODataSource, promptString As String) As String


        promptString = ReplaceBGHLookUpPlaceHolders(ds, promptString)

        If promptString.ToLower.Contains("$FirmenGewerk$".ToLower) Then
            Dim query As String = "select distinct gewerk from t_firmenverwaltung where rtrim(isnull(gewerk,'')) <> '' order by gewerk" & vbCrLf
            Dim lookup As DataTable = ds.RunQuery(query)
            Dim replace As String = "Auswahl FirmenGewerk:" & vbCrLf
            For Each row As DataRow In lookup.Rows
                ' Company trades use the trade name as both label and value, so a model echoing
                ' the pair yields the name rather than an ID.
                replace &= String.Format("({0};{1}),", row("gewerk"), row("gewerk"))
            Next
            promptString &= replace & vbCrLf
        End If

        Return promptString


    End Function

    ''' <summary>
    ''' For each of the four tokens present, matched case-insensitively, appends an "Auswahl
    ''' &lt;name&gt;:" header and the BGH.RG_LOOKUP rows whose SUBBEREICH equals the mapped name as
    ''' "(VALUE_STR;ID)," pairs. With no rows or a Nothing table, the header is still appended.
    ''' </summary>
    Public Shared Function ReplaceBGHLookUpPlaceHolders(ds As TORTERIODataSource, promptString As String)

        Dim query As String = "select ID,VALUE_STR from BGH.RG_LOOKUP where SUBBEREICH= @subid"
        Dim placeHolders As New Dictionary(Of String, String)
        placeHolders.Add("$Gewerk$", "Gewerke")
        placeHolders.Add("$Dringlichkeit$", "Dringlichkeiten")
        placeHolders.Add("$Art$", "Art")
        placeHolders.Add("$Gefaehrdung$", "Gefaehrdungen")

        For Each holder As KeyValuePair(Of String, String) In placeHolders
            If promptString.ToLower.Contains(holder.Key.ToLower) Then
                Dim data As DataTable = ds.RunQuery(query, ds.GetNewParameter("@subid", holder.Value))
                Dim replace As String = "Auswahl " & holder.Value & ":" & vbCrLf
                If data?.Rows.Count > 0 Then
                    For Each row As DataRow In data.Rows
                        replace &= String.Format("({0};{1}),", row("VALUE_STR"), row("ID"))
                    Next
                End If
                promptString &= replace & vbCrLf
            End If
        Next

        Return promptString
    End Function


    ''' <summary>
    ''' Rewrites four fields of the model's JSON to lookup IDs. A value like "(Risiko;17)" splits
    ''' into two parts and becomes "17"; a single part like "Risiko" is looked up by VALUE_STR;
    ''' other counts, such as three, look up the first part. An empty value returns a fixed error
    ''' object.
    ''' </summary>
    Public Shared Function PrepareDataForClient(ds As TORTERIODataSource, llmResponse As String)
        Dim query As String = "select ID from BGH.RG_LOOKUP where Bereich = 'BauDokuMangel' and SUBBEREICH = @subid and VALUE_STR = @value Order By Sort, Value_STR"
        LogHandler.LogInfo(GetType(ChatCompletions.ChatCompletionBase), "Prompt Output: " & llmResponse)
        Dim outputJson As JObject = JsonConvert.DeserializeObject(llmResponse)

        Dim placeHolders As New Dictionary(Of String, String)
        placeHolders.Add("Gewerk", "Gewerke")
        placeHolders.Add("Dringlichkeit", "Dringlichkeiten")
        placeHolders.Add("Art", "Art")
        placeHolders.Add("Gefaehrdung", "Gefaehrdungen")

        For Each holder As KeyValuePair(Of String, String) In placeHolders
            If outputJson.ContainsKey(holder.Key) Then
                Dim value() As String = outputJson(holder.Key).ToString().Split(";".ToCharArray(), StringSplitOptions.RemoveEmptyEntries)
                If value.Length = 2 Then 'Hope KI adds clean data such as GEWERK
                    Dim replace As String = value(1).Replace(")", "")
                    outputJson(holder.Key) = New JValue(replace)
                ElseIf value.Length = 0 Then
                    'ERROR, no Value String
                    Return "{""Mangeltitel"":""NO Value String""}"
                Else

                    Dim data As DataTable = ds.RunQuery(query, ds.GetNewParameter("@value", value(0)), ds.GetNewParameter("@subid", holder.Value))
                    If data?.Rows.Count = 0 Then
                        ' Returns a plain error string, not JSON, naming the field whose value had
                        ' no matching row.
                        Return $"ERROR WITH DB ({holder.Key})"
                    End If

                    ' With several matches the first row wins, following the query's Sort,
                    ' Value_STR order.
                    Dim key = data(0)("ID")
                    outputJson(holder.Key) = New JValue(key)
                End If

            End If
        Next

        Return outputJson.ToString()
    End Function


    ''' <summary>
    ''' Filenames must have an entry for every result index. Classification fields come from the
    ''' first result only; each result adds its description headed by its file name, so files a.jpg
    ''' and b.jpg give "a.jpg", first text, blank line, "b.jpg", second text.
    ''' </summary>
    Public Shared Function PrepareOutputsForClient(results As List(Of String), filenames As List(Of String))
        Dim consolidated As New Dictionary(Of String, String)
        Dim mangelbeschreibung As String = String.Empty
        For i As Integer = 0 To results.Count - 1
            Dim deserializedOutput As Object = Nothing
            Try
                deserializedOutput = JsonConvert.DeserializeObject(results(i))
            Catch ex As Exception
                ' The raw response is kept in the message so unparseable model output can be
                ' inspected.
                Throw New Exception("Fehler bei Parsen der AI Response: " & results(i), ex)
            End Try


            If i = 0 Then
                'Just the first Item has all of the other data. Everything else is mangelbeschreibung
                consolidated.Add("mangeltitel", deserializedOutput("mangeltitel"))
                consolidated.Add("dringlichkeit", deserializedOutput("dringlichkeit"))
                consolidated.Add("gefaehrdung", deserializedOutput("gefaehrdung"))
                consolidated.Add("gewerk", deserializedOutput("gewerk"))
                consolidated.Add("art", deserializedOutput("art"))
                consolidated.Add("firmengewerk", deserializedOutput("firmengewerk"))
            End If



            mangelbeschreibung &= filenames(i) & vbCrLf & deserializedOutput("mangelbeschreibung") & vbCrLf & vbCrLf
        Next

        consolidated.Add("mangelbeschreibung", mangelbeschreibung)
        Return JsonConvert.SerializeObject(consolidated)
    End Function


End Class
