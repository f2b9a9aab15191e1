''' <summary>
''' Checks the prompt queries against the shared test database. Each test writes its own rows with
''' fresh GUIDs through Query, so rows left by other tests in the same database don't match its
''' filters. The tests cover how a stored prompt gets its choice lists appended and how
''' documentation entries stay out of the prompt list yet are found by their assignments. They also
''' cover how a prompt filter holds one value per type and how deleting an assignment matches
''' prompt, type and value together.
''' </summary>
Public Class PromptTests
    ''' <summary>
    ''' Flattens a table into one string per row, its values joined by |, so rows can be compared as
    ''' text.
    ''' </summary>
    Private Shared Function Rows(table As DataTable) As String()
        Return table.Rows.Cast(Of DataRow)().Select(Function(row) String.Join("|", row.ItemArray)).ToArray()
    End Function

    <Fact>
    Public Sub J7_GetPromptByID_AppendsTheChoiceListsOfTheStoredPrompt()
        Dim promptId = NewId(), categoryId = NewId()
        Query("INSERT INTO T_AI_Prompts (UID, DisplayName, Prompt) VALUES (@p0, 'Klassifizierung', 'Ordne ein: $DokumentArt$.')", promptId)
        Query("INSERT INTO T_DOC_WORDTOCAT (CategoryID, WID, Word) VALUES (@p0, 1, 'Eingang'), (@p0, 2, 'Ausgang')", categoryId)
        Dim lists As New Dictionary(Of String, Dictionary(Of String, String)) From {
            {"$DokumentKategorie$", New Dictionary(Of String, String) From {{categoryId, "Rechnungen"}}},
            {"$DokumentArt$", New Dictionary(Of String, String) From {{"R", "Rechnung"}, {"Lieferung", "Lieferung"}}},
            {"$Eingangsart$", New Dictionary(Of String, String) From {{"P", "Post"}}}}

        ' The stored text keeps its $DokumentArt$ placeholder and the lists follow it: the
        ' category as (id;name) and the category's words as Auswahl name:(WID;Word). A list entry
        ' whose key equals its value, such as Lieferung, is written without brackets.
        Dim prompt As String = Prompts.GetPromptByID(Data, promptId, lists)

        Assert.StartsWith("Ordne ein: $DokumentArt$.", prompt)
        Assert.Contains($"({categoryId};Rechnungen),", prompt)
        Assert.Contains("Auswahl Rechnungen:(1;Eingang)(2;Ausgang)", prompt)
        Assert.Contains("Auswahl $DokumentArt$:(R;Rechnung),Lieferung,", prompt)
        Assert.DoesNotContain("$Eingangsart$", prompt)
        Assert.Equal(OpenAIConsts.JSON_Prompt, OpenAIConsts.GetProcessingString(AIProcessingOption.JSON))
        Assert.Null(Prompts.GetPromptByID(Data, NewId()))
    End Sub

    <Fact>
    Public Sub J8_PromptListLeavesOutDocumentation_WhichIsFoundByItsAssignments()
        Dim visibleId = NewId(), modul = "Modul-" & NewId()
        Query("INSERT INTO T_AI_Prompts (UID, DisplayName, Prompt, Description) VALUES (@p0, 'Mängel', 'Finde Mängel', 'sichtbar'), (@p1, @p2, 'Doku Mangel', 'Doku')",
              visibleId, NewId(), $"${modul};Mangel;")

        Dim list = Rows(Prompts.GetPromptList(Data))
        Assert.Contains($"{visibleId}|Mängel|sichtbar", list)
        Assert.DoesNotContain(list, Function(row) row.Contains("|$"))
        Assert.Equal("Doku Mangel", CStr(Prompts.GetAssignDocumentation(Data, New Dictionary(Of String, String) From {{"Bereich", "Mangel"}, {"Modul", modul}})))
        Assert.Equal("", CStr(Prompts.GetAssignDocumentation(Data, New Dictionary(Of String, String) From {{"Modul", modul}})))
    End Sub

    <Fact>
    Public Sub J9_PromptFilter_RefusesARepeatedType_AndListsTypeAndValue()
        Dim filter As New PromptFilterObject()
        Assert.True(filter.AddFilter(Prompts.TypeKeys.Modul, "WebPlan"))
        Assert.True(filter.AddFilter(Prompts.TypeKeys.Bereich, "Mangel"))
        Assert.False(filter.AddFilter(Prompts.TypeKeys.Modul, "Dokumente"))
        Assert.Equal("Modul|WebPlan;Bereich|Mangel;", filter.ToString())
    End Sub

    <Fact>
    Public Sub J10_DeleteAssign_RemovesOnlyThatPromptsAssignmentOfThatTypeAndValue()
        Dim promptId = NewId(), otherId = NewId()
        Query("INSERT INTO T_AI_Prompts_ASSIGN (PromptID, ASSIGN_TYPE, ASSIGN_VALUE) VALUES (@p0, 'Modul', 'WebPlan'), (@p0, 'Bereich', 'WebPlan'), (@p0, 'Bereich', 'Mangel'), (@p1, 'Modul', 'WebPlan')",
              promptId, otherId)

        Prompts.DeleteAssign(Data, promptId, Prompts.TypeKeys.Modul, "WebPlan")

        Dim left = Query("SELECT PromptID, ASSIGN_TYPE, ASSIGN_VALUE FROM T_AI_Prompts_ASSIGN WHERE PromptID IN (@p0, @p1)", promptId, otherId)
        ' Only the row matching prompt, type and value is gone; the same prompt's Bereich|WebPlan
        ' and the other prompt's Modul|WebPlan stay. Both sides are sorted because the query sets
        ' no order.
        Assert.Equal({$"{promptId}|Bereich|Mangel", $"{promptId}|Bereich|WebPlan", $"{otherId}|Modul|WebPlan"}.OrderBy(Function(row) row), Rows(left).OrderBy(Function(row) row))
    End Sub
End Class
