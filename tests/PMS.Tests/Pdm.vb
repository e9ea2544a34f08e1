' Helpers of the PMS tests: the sample's tasks, and tables kept as they are while a test changes
' their rows.

Module Pdm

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

        Public Sub Dispose() Implements IDisposable.Dispose
            For Each T As String In Tables
                ' Generated columns (PMS_TREE's PAR_OBJECT_ID, SON_OBJECT_ID) are the database's to fill.
                Dim Columns As String = String.Join(", ", Table("select column_name from information_schema.columns where table_name = @p0 and table_schema = 'public' and is_generated = 'NEVER' order by ordinal_position", T).Rows.Cast(Of DataRow).Select(Function(R) CStr(R(0))))
                Sql("delete from " & T & "; insert into " & T & " (" & Columns & ") select " & Columns & " from kept_" & T & "; drop table kept_" & T)
            Next
        End Sub
    End Class

End Module
