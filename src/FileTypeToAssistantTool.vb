Public Class FileTypeToAssistantTool
    ''' <summary>
    ''' The text documents that file_search reads get file_search, any other file code_interpreter.
    ''' </summary>
    Public Shared Function GetFileTool(filename As String) As EFileTools
        Dim documents = {".pdf", ".doc", ".docx", ".txt", ".md", ".html", ".json", ".pptx"}
        Return If(documents.Contains(LCase(IO.Path.GetExtension(filename))), EFileTools.file_search, EFileTools.code_interpreter)
    End Function
End Class
