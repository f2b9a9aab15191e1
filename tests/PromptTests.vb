Public Class PromptTests
    <Fact>
    Public Sub J7_GetPromptByID_AppendsTheChoiceListsOfTheStoredPrompt()
        Dim promptId = NewId(), categoryId = NewId()
        Execute("INSERT INTO T_AI_Prompts (UID, DisplayName, Prompt) VALUES (@p0, 'Klassifizierung', 'Ordne ein: $DokumentArt$.')", promptId)
        Execute("INSERT INTO T_DOC_WORDTOCAT (CategoryID, WID, Word) VALUES (@p0, 1, 'Eingang'), (@p0, 2, 'Ausgang')", categoryId)
        Dim lists As New Dictionary(Of String, Dictionary(Of String, String)) From {
            {"$DokumentKategorie$", New Dictionary(Of String, String) From {{categoryId, "Rechnungen"}}},
            {"$DokumentArt$", New Dictionary(Of String, String) From {{"R", "Rechnung"}, {"Lieferung", "Lieferung"}}},
            {"$Eingangsart$", New Dictionary(Of String, String) From {{"P", "Post"}}}}

        Dim prompt As String = Prompts.GetPromptByID(Data, promptId, lists)

        Assert.StartsWith("Ordne ein: $DokumentArt$.", prompt)
        Assert.Contains($"({categoryId};Rechnungen),", prompt)
        Assert.Contains("Auswahl Rechnungen:(1;Eingang)(2;Ausgang)", prompt)
        Assert.Contains("Auswahl $DokumentArt$:(R;Rechnung),Lieferung,", prompt)
        Assert.DoesNotContain("$Eingangsart$", prompt)
        Assert.Equal(OpenAIConsts.JSON_Prompt, OpenAIConsts.GetProcessingString(AIProcessingOption.JSON))
        Assert.Null(Prompts.GetPromptByID(Data, NewId()))
    End Sub
End Class
