' Helpers of the PMS tests: the sample's tasks, and tables kept as they are while a test changes
' their rows.

Module Pdm

    ' Each row's columns (those named, else all) joined by " | ", NULL as "-".
    Public Function Lines(ByVal Rows As DataTable, ByVal ParamArray Columns() As String) As String()
        If Columns.Length = 0 Then Columns = Rows.Columns.Cast(Of DataColumn).Select(Function(C) C.ColumnName).ToArray()
        Return Rows.Rows.Cast(Of DataRow).Select(Function(R) String.Join(" | ", Columns.Select(Function(C) If(TypeOf R(C) Is DBNull, "-", Convert.ToString(R(C), Globalization.CultureInfo.InvariantCulture))))).ToArray()
    End Function

    ' Page T for the query and the posted form, its Page_Load run up to the licence check.
    Public Function Loaded(Of T As Web.UI.Page)(ByVal Query As String, Optional ByVal Form As Collections.Specialized.NameValueCollection = Nothing) As T
        Dim Page As T = NewPage(Of T)(Query, Form)
        [Call](Page, "Page_Load", Nothing, EventArgs.Empty)
        Return Page
    End Function

    ' A PMS object of the sample (class PMS).
    Public Function Task(ByVal Id As Integer) As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
        Return SmarTeam.Std.Foundation.SessionUtility.SmSession.ObjectStore.RetrieveObject(410, Id)
    End Function

    ' The rows of the tables named, put back as they were when the test is done with them.
    Public Function Kept(ByVal ParamArray Tables() As String) As IDisposable
        Return New KeptTables(Tables)
    End Function

    Private Class KeptTables
        Implements IDisposable

        Private ReadOnly Tables() As String

        Public Sub New(ByVal Tables() As String)
            Me.Tables = Tables
            For Each T As String In Tables
                Sql("drop table if exists kept_" & T & "; create table kept_" & T & " as select * from " & T)
            Next
        End Sub

        ' The columns a table is given (not those it generates itself) are put back.
        Public Sub Dispose() Implements IDisposable.Dispose
            For Each T As String In Tables
                Dim Columns As String = CStr(Sql("select string_agg(column_name, ', ' order by ordinal_position) from information_schema.columns " &
                                                 "where table_schema = 'public' and table_name = @p0 and is_generated = 'NEVER'", T))
                Sql("delete from " & T & "; insert into " & T & " (" & Columns & ") select " & Columns & " from kept_" & T & "; drop table kept_" & T)
            Next
        End Sub
    End Class

End Module
