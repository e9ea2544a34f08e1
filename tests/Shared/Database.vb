Imports Npgsql

' Helpers the test projects share: a fresh PDM database, loaded once a test run, and SQL of the
' tests' own, its values as parameters, run by the PDM stand-in's database layer.
' The tests share the process's sign-in and database: one test at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module Database

    Private ReadOnly Loaded As New Lazy(Of Boolean)(AddressOf LoadDatabase)

    ' Loads the stand-in's and the parts' SQL into a fresh database.
    Private Function LoadDatabase() As Boolean
        Dim Root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
        Dim Info As New ProcessStartInfo("bash", Path.Combine(Root, "stubs", "Pdm", "db", "load.sh") & " --fresh")
        Info.UseShellExecute = False
        Info.RedirectStandardOutput = True
        Dim P As Process = Process.Start(Info)
        P.StandardOutput.ReadToEnd()
        P.WaitForExit()
        If P.ExitCode <> 0 Then Throw New Exception("load.sh failed")
        ' Connections pooled before the load belong to the dropped database.
        NpgsqlConnection.ClearAllPools()
        Return True
    End Function

    Public Sub FreshDatabase()
        Dim Done As Boolean = Loaded.Value
    End Sub

    ' The rows of a query whose values are bound to @p0, @p1 ...
    Public Function Table(ByVal Sql As String, ByVal ParamArray Args() As Object) As DataTable
        Return PdmDb.Table(Sql, Args)
    End Function

    ' Runs a statement with @p0, @p1 ... bound to Args; its first value, if any.
    Public Function Sql(ByVal Statement As String, ByVal ParamArray Args() As Object) As Object
        Return PdmDb.Scalar(Statement, Args)
    End Function

End Module
