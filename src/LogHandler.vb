''' <summary>
''' Writes each log entry to the console with its level and the name of the source type.
''' </summary>
Public Class LogHandler
    Public Shared Sub LogError(source As Type, message As String)
        Write("ERROR", source, message)
    End Sub

    Public Shared Sub LogWarn(source As Type, message As String)
        Write("WARN", source, message)
    End Sub

    Public Shared Sub LogInfo(source As Type, message As String)
        Write("INFO", source, message)
    End Sub

    Private Shared Sub Write(level As String, source As Type, message As String)
        Console.WriteLine($"[{level}] {source.Name}: {message}")
    End Sub
End Class
