Public Class FileTypeToAssistantTool
    ''' <summary>
    ''' Ignores filename and always returns Nothing.
    ''' </summary>
    Public Shared Function GetFileTool(filename As String) As EFileTools
        Return Nothing
    End Function
End Class
