' Reads AI prompts from the database and builds German prompt text around them. GetPromptByID
' loads a stored prompt and can extend it with choice lists, with categories and their words taken
' from T_DOC_WORDTOCAT. GetPromptAssignsByBereich finds prompts whose assignments match every
' given type|value pair. GetPromptList and GetAssignDocumentation divide plain prompts from
' entries whose DisplayName starts with "$".
Imports System.Data.Common
Imports TORTERIO.XMLStructure

Public Class Prompts
    ''' <summary>
    ''' Looks up a prompt by UID and returns the first row's Prompt value. When no row matches, it
    ''' logs a warning and returns Nothing.
    ''' </summary>
    Public Shared Function GetPromptByID(ds As TORTERIODataSource, promptId As String) As String
        Dim promptQuery = "select Prompt from T_AI_Prompts where UID = @PromptID"
        Dim dt = ds.RunQuery(promptQuery, {ds.GetNewParameter("@PromptID", promptId)})

        If dt.Rows.Count = 0 Then
            LogHandler.LogWarn(GetType(GeneralUtils), "Couldn't find Prompt with this ID. Resorting to Default Prompt")
            Return Nothing
        End If

        Return dt(0)("Prompt")
    End Function

    ''' <summary>
    ''' A "$DokumentKategorie$" key appends the category choice block and the "dokumente" key
    ''' instruction. Any other key is appended as a choice list only if its token already occurs in
    ''' the prompt, and the token itself stays. E.g. key "$Art$" with {"R":"Rechnung"} appends
    ''' "Auswahl $Art$:(R;Rechnung),".
    ''' </summary>
    Public Shared Function GetPromptByID(ds As TORTERIODataSource, promptId As String, propDict As Dictionary(Of String, Dictionary(Of String, String))) '$DokumentArt$, Dokumentart,beschreibung,bezeichnung; Eingangsart Rechnung,Lieferung
        Dim prompt As String = GetPromptByID(ds, promptId)
        For Each pair As KeyValuePair(Of String, Dictionary(Of String, String)) In propDict
            If pair.Key = "$DokumentKategorie$" Then
                prompt += GetCategorySelectionForPrompt(ds, pair.Value)
                prompt += "Für die Sammlung an Dokumenten nutze den key :""dokumente"""
            ElseIf prompt.Contains(pair.Key) Then
                prompt += $"Auswahl {pair.Key}:"
                prompt &= GetKeyValuePairsForPrompt(pair.Value)
            End If
        Next
        Return prompt

    End Function

    ''' <summary>
    ''' Joins pairs as key|value separated by semicolons, e.g. Modul=Dokumente and Bereich=Mangel
    ''' give "Modul|Dokumente;Bereich|Mangel", which the string overload splits.
    ''' </summary>
    Shared Function GetPromptAssignsByBereich(ds As TORTERIODataSource, proplist As Dictionary(Of String, String)) As DataTable
        Dim propstring As String = String.Empty
        For Each pair In proplist
            If propstring <> String.Empty Then propstring += ";"
            propstring += pair.Key + "|" + pair.Value
        Next
        Return GetPromptAssignsByBereich(ds, propstring)
    End Function
    Shared Function GetPromptAssignsByBereich(ds As TORTERIODataSource, propString As String) As DataTable

        ' The list is split on ";" into a table variable. row_number per PromptID reaches
        ' @tabParamCnt only when that many assignment rows match, so with two pairs a prompt is
        ' returned only if both of them match. DisplayName comes from a left join and can be NULL.
        Dim Query = "declare @tabParam table (assignParam nvarchar(500))
					declare @tabParamCnt int

					insert into @tabParam
					select pnr from dbo.spSplitString (@proplist,';')

					select @tabParamCnt = count(*) from @tabParam

					select prompts.DisplayName,prompts.PromptID from (
					    select pass.PromptID,prompts.DisplayName, row_number() over (partition by PromptID order by ASSIGN_TYPE) rownum
					    from T_AI_Prompts_ASSIGN pass
					    left join dbo.T_AI_Prompts prompts on pass.PromptID = prompts.UID
					    where pass.ASSIGN_TYPE + '|' + pass.ASSIGN_VALUE in (select assignParam from @tabParam)
					) as prompts
					where prompts.rownum = @tabParamCnt"

        Return ds.RunQuery(Query, {ds.GetNewParameter("@proplist", propString)})

    End Function


    ''' <summary>
    ''' A pair whose key equals its value is written once, and other pairs are written as
    ''' (key;value). A comma follows each entry, e.g. {"A":"A","1":"Rechnung"} gives
    ''' "A,(1;Rechnung),". An empty dictionary gives an empty string.
    ''' </summary>
    Public Shared Function GetKeyValuePairsForPrompt(propDict As Dictionary(Of String, String))
        Dim prompt As String = String.Empty
        For Each pair As KeyValuePair(Of String, String) In propDict
            If pair.Key = pair.Value Then
                prompt += pair.Value
            Else
                prompt += $"({pair.Key};{pair.Value})"
            End If
            prompt += ","
        Next
        Return prompt
    End Function

    ''' <summary>
    ''' Dictionary keys are category IDs and values are category names. Subcategory words are
    ''' gathered in the same loop, so both blocks keep the dictionary's order.
    ''' </summary>
    Public Shared Function GetCategorySelectionForPrompt(ds As TORTERIODataSource, words As Dictionary(Of String, String)) As String
        Dim prompt As String = "Gib mir eine Kategorie und SubCategory aus. Diese sollen dieselbe KategorieID haben"
        prompt += "Gib mir bei der DokumentenArt Eine KategorieID und eine SubKategorieID an getrennt mit "";"", z.B. 1;2. Wobei 1 die KategorieID und 2 die SubKategorieID ist."
        prompt += "Nutze den Key für die Ausgabe der Kategorie und Subkategorie: ""kategorieid""  "
        prompt += vbNewLine + "Auswahl Kategorien:"
        Dim subCatWords As String = ""
        For Each pair As KeyValuePair(Of String, String) In words
            prompt += vbNewLine + $"({pair.Key};{pair.Value}),"
            subCatWords += GetSubCategoryWords(ds, pair.Value, pair.Key)
        Next
        prompt += vbNewLine + "Auswahl SubKategorien:"
        prompt += subCatWords
        Return prompt
    End Function
    ''' <summary>
    ''' Returns an "Auswahl &lt;category&gt;:" header followed by (WID;Word) pairs for that category
    ''' ID, or only the header when nothing matches.
    ''' </summary>
    Public Shared Function GetSubCategoryWords(ds As TORTERIODataSource, category As String, categoryID As String) As String
        Dim retStr As String = vbNewLine + $"Auswahl {category}:"
        Dim Query As String = ($"Select CategoryID,WID,Word from T_DOC_WORDTOCAT where CategoryID = @catid")
        Dim dt = ds.RunQuery(Query, {ds.GetNewParameter("@catid", categoryID)})

        ' A Nothing table makes the comparison Nothing, which If treats as False.
        If dt?.Rows().Count > 0 Then
            For Each row As DataRow In dt.Rows
                retStr += $"({row("WID")};{row("Word")})"
            Next
        End If

        Return retStr
    End Function

    ''' <summary>
    ''' Enum names are used as text; TypeKeys names match ASSIGN_TYPE values and the keys read by
    ''' GetAssignDocumentation.
    ''' </summary>
    Enum TypeKeys
        Bereich
        Modul
        SubBereich
    End Enum
    Enum ModulKeys
        NONE 'Standard
        WebPlan
        Dokumente
    End Enum
    Enum BereichKeys
        NONE 'Standard
        Mangel
        Kategoriesierung
    End Enum
    Enum SubBereichKeys
        NONE 'Standard
        MangelBeschreibung
    End Enum

    Shared Function GetPromptList(ds As TORTERIODataSource) As DataTable
        ' Entries whose DisplayName starts with "$" are left out here; GetAssignDocumentation
        ' reads them instead.
        Dim Query = "Select UID,DisplayName,Description from T_AI_Prompts WHERE DisplayName NOT LIKE '$%'"
        Return ds.RunQuery(Query)
    End Function

    Shared Function GetAssignDocumentation(ds As TORTERIODataSource, assigns As Dictionary(Of String, String))
        Dim Query = "Select Prompt,Description from T_AI_Prompts WHERE DisplayName LIKE @key"

        ' Builds the key in the fixed order Modul, Bereich, SubBereich, each followed by ";", e.g.
        ' "$Dokumente;Mangel;". Without added wildcards, LIKE matches this text exactly.
        Dim displaykey As String = "$"
        If assigns.ContainsKey(TypeKeys.Modul.ToString) Then displaykey += assigns("Modul") + ";"
        If assigns.ContainsKey(TypeKeys.Bereich.ToString) Then displaykey += assigns("Bereich") + ";"
        If assigns.ContainsKey(TypeKeys.SubBereich.ToString) Then displaykey += assigns("SubBereich") + ";"

        ' Returns the first match's Prompt, or an empty string when there is no row or the table
        ' is Nothing.
        Dim dt = ds.RunQuery(Query, {ds.GetNewParameter("@key", displaykey)})
        If dt?.Rows.Count > 0 Then
            Return dt.Rows(0)("Prompt").ToString
        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' Deletes assignment rows that match all three values; the type is stored as its TypeKeys
    ''' name, e.g. "Modul".
    ''' </summary>
    Shared Function DeleteAssign(ds As TORTERIODataSource, promptID As String, assignType As TypeKeys, assignValue As String)
        Dim query = "DELETE FROM T_AI_Prompts_Assign WHERE PromptID = @PromptID AND ASSIGN_VALUE = @ASSIGN_VALUE AND ASSIGN_TYPE = @ASSIGN_TYPE"
        ds.RunQuery(query, {
            ds.GetNewParameter("@PromptID", promptID),
            ds.GetNewParameter("@ASSIGN_VALUE", assignValue),
            ds.GetNewParameter("@ASSIGN_TYPE", assignType.ToString())
        })
    End Function
End Class
