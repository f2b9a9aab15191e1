''' <summary>
''' Pairs an assistant ID with a model name, both set by the constructor.
''' </summary>
Friend Class ThreadRunObject
    Public assistant_id As String
    Public model As String

    Public Sub New(assistantid As String, model As String)
        assistant_id = assistantid
        Me.model = model
    End Sub

End Class
