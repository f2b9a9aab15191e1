''' <summary>
''' Collects at most one string value per Prompts.TypeKeys key. AddFilter logs and returns False for
''' a repeated key, keeping the first value. ToString writes each entry as key name, "|", value, ";"
''' in dictionary order, so no filters give an empty string.
''' </summary>
Public Class PromptFilterObject
    Dim Dict As Dictionary(Of Prompts.TypeKeys, String)
    Public Sub New()
        Dict = New Dictionary(Of Prompts.TypeKeys, String)()
    End Sub
    Public Function AddFilter(Type As Prompts.TypeKeys, Value As String) As Boolean
        If Me.Dict Is Nothing Then Dict = New Dictionary(Of Prompts.TypeKeys, String)

        If Me.Dict.ContainsKey(Type) Then
            LogHandler.LogError(GetType(PromptFilterObject), "Could not add Filter (Duplicated Key)" & Type)
            Return False
        Else
            Me.Dict.Add(Type, Value)
            Return True
        End If
    End Function

    Public Overrides Function ToString() As String
        Dim returnString As String = String.Empty
        For Each entry In Me.Dict
            returnString += String.Format("{0}|{1};", entry.Key.ToString(), entry.Value)
        Next
        Return returnString
    End Function


End Class
