' Stand-in for the PDM system's database layer: every call of the object store, the metadata and the
' queries goes to PostgreSQL through Npgsql, with the connection string of the host's appSettings
' "PdmConnection".
Imports System.Configuration
Imports System.Text.RegularExpressions
Imports Npgsql

Friend Module PdmDb

    ' The host's settings, read once: the connection, the user the web sign-in logs in as, and the
    ' folder of the configuration-set files.
    Friend ReadOnly ConnectionString As String = ConfigurationManager.AppSettings("PdmConnection")
    Friend ReadOnly UserName As String = ConfigurationManager.AppSettings("PdmUser")
    Friend ReadOnly ConfigurationDir As String = ConfigurationManager.AppSettings("PdmConfigurationDir")

    Friend Function Connect() As NpgsqlConnection
        Dim Conn As New NpgsqlConnection(ConnectionString)
        Conn.Open()
        Return Conn
    End Function

    ' Runs Sql with @p0, @p1 ... bound to Args and returns its rows.
    Friend Function Table(ByVal Sql As String, ByVal ParamArray Args() As Object) As DataTable
        Using Conn As NpgsqlConnection = Connect(), Cmd As NpgsqlCommand = Command(Conn, Sql, Args)
            Dim Result As New DataTable
            Using Reader As NpgsqlDataReader = Cmd.ExecuteReader()
                Result.Load(Reader)
            End Using
            Return Result
        End Using
    End Function

    Friend Function Execute(ByVal Sql As String, ByVal ParamArray Args() As Object) As Integer
        Using Conn As NpgsqlConnection = Connect(), Cmd As NpgsqlCommand = Command(Conn, Sql, Args)
            Return Cmd.ExecuteNonQuery()
        End Using
    End Function

    Friend Function Scalar(ByVal Sql As String, ByVal ParamArray Args() As Object) As Object
        Using Conn As NpgsqlConnection = Connect(), Cmd As NpgsqlCommand = Command(Conn, Sql, Args)
            Return Cmd.ExecuteScalar()
        End Using
    End Function

    Private Function Command(ByVal Conn As NpgsqlConnection, ByVal Sql As String, ByVal Args() As Object) As NpgsqlCommand
        Dim Cmd As New NpgsqlCommand(Sql, Conn)
        For i As Integer = 0 To Args.Length - 1
            Cmd.Parameters.AddWithValue("p" & i, If(Args(i), DBNull.Value))
        Next
        Return Cmd
    End Function

    ' The SQL Server forms that the parts' SQL sends and PostgreSQL can't read, rewritten:
    ' convert(datetime, 'y-m-d'[, style]) to a timestamp, convert(varchar[(n)], date, style) to the
    ' text SQL Server gives for that style, "exec p a, b" to "select p(a, b)",
    ' "select top n ..." to "select ... limit n", SYSTEM_USER to the login (current_user), "> =" and
    ' "< =" to ">=" and "<=", an UPDATE's SET targets named with their table to bare columns, and a select
    ' list's "name = case ... end" to "case ... end as name".
    Friend Function Rewrite(ByVal Sql As String) As String
        Sql = Regex.Replace(Sql, "([<>])\s+=", "$1=")
        Dim Target As Match = Regex.Match(Sql, "^\s*update\s+(\w+)", RegexOptions.IgnoreCase)
        If Target.Success Then Sql = Regex.Replace(Sql, "(\bset\s+|,\s*)" & Target.Groups(1).Value & "\.(\w+\s*=)", "$1$2", RegexOptions.IgnoreCase)
        Sql = Regex.Replace(Sql, "convert\s*\(\s*datetime\s*,\s*('[^']*')\s*(,\s*\d+\s*)?\)", "cast($1 as timestamp)", RegexOptions.IgnoreCase)
        Sql = DateText(Sql)
        Sql = Regex.Replace(Sql, "^\s*exec\s+([\w.]+)\s*(.*?)\s*;?\s*$", "select $1($2)", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Sql = Regex.Replace(Sql, "^(\s*select\b.*?,\s*)(\w+)\s*=\s*(case\b.*?\bend)\b", "$1$3 as $2", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        Dim Top As Match = Regex.Match(Sql, "^(\s*select\s+)top\s+(\d+)\s+", RegexOptions.IgnoreCase)
        If Top.Success Then Sql = Top.Groups(1).Value & Sql.Substring(Top.Length) & " limit " & Top.Groups(2).Value
        Return Regex.Replace(Sql, "\bSYSTEM_USER\b", "current_user", RegexOptions.IgnoreCase)
    End Function

    ' The text SQL Server gives a date in the styles the parts send: 112 yyyymmdd, 120 yyyy-mm-dd hh:mi:ss.
    Private ReadOnly DateStyles As New Dictionary(Of String, String) From {{"112", "YYYYMMDD"}, {"120", "YYYY-MM-DD HH24:MI:SS"}}

    ' Each convert(varchar[(n)], expr, style) of a style above to expr's text in that style, cut to n
    ' characters (30 without a length, as SQL Server does).
    Private Function DateText(ByVal Sql As String) As String
        Return Regex.Replace(Sql, "convert\s*\(\s*varchar\s*(?:\(\s*(\d+)\s*\))?\s*,\s*([^,()]+?)\s*,\s*(112|120)\s*\)",
                             Function(M) "cast(to_char(" & M.Groups(2).Value & ", '" & DateStyles(M.Groups(3).Value) & "') as varchar(" & If(M.Groups(1).Success, M.Groups(1).Value, "30") & "))",
                             RegexOptions.IgnoreCase)
    End Function

End Module
