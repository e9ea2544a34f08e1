Imports System.Configuration
Imports Npgsql

' Helpers the test projects share: a fresh PDM database, loaded once a test run, and SQL of the
' tests' own, its values as parameters.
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
        Using Conn As NpgsqlConnection = Connect(), Cmd As NpgsqlCommand = Command(Conn, Sql, Args)
            Dim Result As New DataTable
            Using Reader As NpgsqlDataReader = Cmd.ExecuteReader()
                Result.Load(Reader)
            End Using
            Return Result
        End Using
    End Function

    ' Runs a statement with @p0, @p1 ... bound to Args; its first value, if any.
    Public Function Sql(ByVal Statement As String, ByVal ParamArray Args() As Object) As Object
        Using Conn As NpgsqlConnection = Connect(), Cmd As NpgsqlCommand = Command(Conn, Statement, Args)
            Return Cmd.ExecuteScalar()
        End Using
    End Function

    Private Function Connect() As NpgsqlConnection
        Dim Conn As New NpgsqlConnection(ConfigurationManager.AppSettings("PdmConnection"))
        Conn.Open()
        Return Conn
    End Function

    Private Function Command(ByVal Conn As NpgsqlConnection, ByVal Sql As String, ByVal Args() As Object) As NpgsqlCommand
        Dim Cmd As New NpgsqlCommand(Sql, Conn)
        For i As Integer = 0 To Args.Length - 1
            Cmd.Parameters.AddWithValue("p" & i, If(Args(i), DBNull.Value))
        Next
        Return Cmd
    End Function

End Module
