''' <summary>
''' Checks how the library unwraps a model's JSON answer and reads its fields, with no service or
''' database involved.
''' </summary>
Public Class OutputTests
    <Fact>
    Public Sub J13_ClearOutput_UnwrapsFencedDocumentAndSingleObjectAnswers()
        Assert.Equal("[1]", GeneralUtils.ClearMDOutput("```json[1]```"))
        Assert.Equal("{""a"":1}", GeneralUtils.ClearMDOutput("{""a"":1}"))

        ' ClearOutput gives the items and a success flag. A fenced array yields its 2 items, an
        ' object holding dokumente yields that array's 3 items, a lone object becomes one item,
        ' and a bare 42 fails.
        Dim fenced = GeneralUtils.ClearOutput("```json[{""a"":1},{""a"":2}]```")
        Assert.True(fenced.Item2)
        Assert.Equal(2, fenced.Item1.Count)
        Dim documents = GeneralUtils.ClearOutput("{""dokumente"":[{""a"":1},{""a"":2},{""a"":3}]}")
        Assert.Equal(3, documents.Item1.Count)
        Dim oneObject = GeneralUtils.ClearOutput("{""a"":1}")
        Assert.Equal(1, oneObject.Item1(0)("a").Value(Of Integer)())
        Assert.False(GeneralUtils.ClearOutput("42").Item2)
    End Sub

    <Fact>
    Public Sub J13_ProcessPromptOutput_JoinsTheFields_AndAppliesItsKeywordRules()
        Dim answer = GeneralUtils.ClearOutput("{""dokumente"":[{""zusammenfassung"":""Rechnung. "",""schlagwörter"":""Bau;"",""schlagwörter2"":"";""},{""zusammenfassung"":""Lieferschein."",""schlagwörter"":""Holz;""}]}")
        ' Summaries and keywords of all documents are joined in order, so "Rechnung. " plus
        ' "Lieferschein." gives "Rechnung. Lieferschein.". The Metadata part stays empty in every
        ' case shown.
        Assert.Equal(("Rechnung. Lieferschein.", "Bau;Holz;", ""), GeneralUtils.ProcessPromptOutput(answer.Item1))
        Assert.Equal("", GeneralUtils.ProcessPromptOutput(JArray.Parse("[{""schlagwörter"":"";"",""schlagwörter2"":""A;""}]")).Metadata)
        Assert.Equal("", GeneralUtils.ProcessPromptOutput(JArray.Parse("[{""schlagwörter"":""Haus;Vererben""}]")).Metadata)

        Assert.True(GeneralUtils.CheckAIOutputIfError("{""error"":""true""}"))
        Assert.False(GeneralUtils.CheckAIOutputIfError("{""zusammenfassung"":""x""}"))
    End Sub
End Class
