''' <summary>
''' What the tests share: a database of their own, made from src/Schema.sql on the local PostgreSQL
''' (LLMCONNECTOR_DB, with a local default), and configs for the LLM service stand-in.
''' </summary>
Public Module TestSetup
    Private ReadOnly Database As New Lazy(Of TORTERIODataSource)(AddressOf CreateDatabase)

    Public ReadOnly Property Data As TORTERIODataSource
        Get
            Return Database.Value
        End Get
    End Property

    Private Function CreateDatabase() As TORTERIODataSource
        Dim server As New NpgsqlConnectionStringBuilder(If(Environment.GetEnvironmentVariable("LLMCONNECTOR_DB"),
            "Host=127.0.0.1;Username=postgres;Password=postgres;Database=postgres"))
        Dim admin As New TORTERIODataSource(server.ConnectionString)
        admin.RunQuery("DROP DATABASE IF EXISTS llmconnector_tests WITH (FORCE)")
        admin.RunQuery("CREATE DATABASE llmconnector_tests")
        server.Database = "llmconnector_tests"
        Dim ds As New TORTERIODataSource(server.ConnectionString)
        ds.RunQuery(IO.File.ReadAllText(IO.Path.Combine(AppContext.BaseDirectory, "Schema.sql")))
        Return ds
    End Function

    ''' <summary>Runs SQL that a test writes its own rows with; the values go in as @p0, @p1, ...</summary>
    Public Function Query(sql As String, ParamArray values() As Object) As DataTable
        Return Data.RunQuery(sql, values.Select(Function(v, i) Data.GetNewParameter("@p" & i, v)).ToArray())
    End Function

    Public Function NewId() As String
        Return Guid.NewGuid().ToString()
    End Function

    Public Function OpenAIConfig(Optional key As String = "sk-test") As LLMConfig
        Return LLMConfig.CreateLLMConfig("OpenAI", key, Nothing, "asst_test", 30000, "gpt-4o")
    End Function

    Public Function AzureConfig(Optional key As String = "azure-test") As LLMConfig
        Return LLMConfig.CreateLLMConfig("AzureGPT", key, Environment.GetEnvironmentVariable("AZURE_OPENAI_ENDPOINT"),
                                         "asst_test", 30000, "gpt-4o")
    End Function

    ''' <summary>Polls a run as a caller does until it leaves the queue; gives its last status.</summary>
    Public Async Function WaitForRunAsync(thread As LLMThreadBase, runId As String, config As LLMConfig) As Task(Of String)
        For attempt = 1 To 50
            Dim status = Await thread.GetThreadStatusAsync(runId, config)
            If status <> "queued" AndAlso status <> "in_progress" Then Return status
            Await Task.Delay(100)
        Next
        Return "timed out"
    End Function
End Module
