''' <summary>
''' Tests the web-plan helpers against seeded database rows. It covers building a prompt from
''' placeholder lists, mapping labels to lookup IDs, and merging several JSON outputs into one.
''' </summary>
Public Class WebPlanTests
    <Fact>
    Public Sub J11_MakeWebPlanPrompt_AppendsTheListsOfTheNamedPlaceholders()
        Dim promptId = NewId()
        Query("INSERT INTO T_AI_Prompts (UID, DisplayName, Prompt) VALUES (@p0, 'WebPlan', 'Beschreibe den Mangel. $dringlichkeit$ $FirmenGewerk$')", promptId)
        Query("INSERT INTO BGH.RG_LOOKUP (ID, Bereich, SUBBEREICH, VALUE_STR, Sort) VALUES (31, 'BauDokuMangel', 'Dringlichkeiten', 'Hoch', 1), (32, 'BauDokuMangel', 'Dringlichkeiten', 'Niedrig', 2), (33, 'BauDokuMangel', 'Gefaehrdungen', 'Absturz', 1)")
        ' The gewerk rows include a duplicate, an empty value, a blank value and NULL. The
        ' expected list has each non-blank value once, sorted, as "(value;value)".
        Query("INSERT INTO t_firmenverwaltung (gewerk) VALUES ('Maler'), ('Elektro'), ('Maler'), (''), ('  '), (NULL)")

        ' The lists are appended after the unchanged prompt text as "(label;id)," entries in Sort
        ' order. The Gefaehrdungen row is left out because no placeholder names it.
        Assert.Equal("Beschreibe den Mangel. $dringlichkeit$ $FirmenGewerk$" &
                     "Auswahl Dringlichkeiten:" & vbCrLf & "(Hoch;31),(Niedrig;32)," & vbCrLf &
                     "Auswahl FirmenGewerk:" & vbCrLf & "(Elektro;Elektro),(Maler;Maler)," & vbCrLf,
                     WebPlan.MakeWebPlanPrompt(Data, promptId))
    End Sub

    <Fact>
    Public Sub J12_PrepareDataForClient_TurnsLabelsIntoLookupIDs_AndOutputsAreJoinedInOrder()
        ' Two "Riss" rows differ only in Sort. ID 41, with Sort 1, is the expected pick, while
        ' "Fleck" exists only in another Bereich.
        Query("INSERT INTO BGH.RG_LOOKUP (ID, Bereich, SUBBEREICH, VALUE_STR, Sort) VALUES (42, 'BauDokuMangel', 'Art', 'Riss', 2), (41, 'BauDokuMangel', 'Art', 'Riss', 1), (43, 'Andere', 'Art', 'Fleck', 1)")

        Dim prepared = JObject.Parse(CStr(WebPlan.PrepareDataForClient(Data, "{""Gewerk"":""(Maler;12)"",""Art"":""Riss"",""Mangeltitel"":""Riss in der Wand""}")))
        ' "(Maler;12)" reduces to the id after the semicolon.
        Assert.Equal("12", prepared("Gewerk").ToString())
        Assert.Equal(41, prepared("Art").Value(Of Integer)())
        Assert.Equal("Riss in der Wand", prepared("Mangeltitel").ToString())
        ' An empty Gewerk gives only a Mangeltitel of "NO Value String".
        Assert.Equal("{""Mangeltitel"":""NO Value String""}", CStr(WebPlan.PrepareDataForClient(Data, "{""Gewerk"":""""}")))
        ' A label with no BauDokuMangel row returns an error string naming the field.
        Assert.Equal("ERROR WITH DB (Art)", CStr(WebPlan.PrepareDataForClient(Data, "{""Art"":""Fleck""}")))

        Dim outputs = JObject.Parse(CStr(WebPlan.PrepareOutputsForClient(
            New List(Of String) From {"{""mangeltitel"":""Riss"",""gewerk"":""12"",""mangelbeschreibung"":""an der Decke""}", "{""mangelbeschreibung"":""am Boden""}"},
            New List(Of String) From {"decke.jpg", "boden.jpg"})))
        Assert.Equal("Riss", outputs("mangeltitel").ToString())
        Assert.Equal("12", outputs("gewerk").ToString())
        ' The descriptions are joined in input order. Each is preceded by its image name and
        ' followed by a blank line.
        Assert.Equal($"decke.jpg{vbCrLf}an der Decke{vbCrLf}{vbCrLf}boden.jpg{vbCrLf}am Boden{vbCrLf}{vbCrLf}", outputs("mangelbeschreibung").ToString())
    End Sub
End Class
