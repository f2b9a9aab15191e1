''' <summary>
''' Holds an assistant identifier, set once by the constructor.
''' </summary>
Public Class Assistant
    Public assistant_id As String
    Public Sub New(id As String)
        assistant_id = id
    End Sub
End Class
