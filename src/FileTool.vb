''' <summary>
''' Stores the name of an EFileTools value as its type string.
''' </summary>
Public Class FileTool
    Public type As String
    Public Sub New(type As EFileTools)
        Me.type = type.ToString
    End Sub
End Class
