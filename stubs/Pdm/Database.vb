' Stand-in for the PDM system's database access (SmApplic): the database reports SQL Server, whose SQL
' the parts carry, and runs it on PostgreSQL after the rewrites of PdmDb.Rewrite; a query opened on
' the connection is a cursor, a number, whose current record goes into a record list.
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList

Namespace SmarTeam.Std.Interop.SmarTeam.SmApplic

    Public Enum DatabaseTypeEnum
        SmDbTypeOracle = 2
        SmDbTypeDB2 = 3
        SmDbTypeMSSQLServer = 4
    End Enum

    Partial Public Class SmDatabase
        Public ReadOnly DatabaseType As DatabaseTypeEnum = DatabaseTypeEnum.SmDbTypeMSSQLServer
        Public ReadOnly SiteId As String = "1"
        Public ReadOnly Identifier As String = "pdm"
        Public ReadOnly ReplicaIdentifier As String = "pdm"
    End Class

    Public Class SmDatabaseConnection
        ' Runs a statement; 0 when it succeeded.
        Public Function ExecSQL3(ByVal Sql As String) As Integer
            PdmDb.Execute(PdmDb.Rewrite(Sql))
            Return 0
        End Function

        Public Sub ExecSQL(ByVal Sql As String)
            PdmDb.Execute(PdmDb.Rewrite(Sql))
        End Sub

        ' Each statement commits by itself.
        Public Sub TransactionCommit()
        End Sub

        ' The rows of the queries opened, by cursor, and the row each cursor is on.
        Private ReadOnly Cursors As New Dictionary(Of Long, DataTable)
        Private ReadOnly Positions As New Dictionary(Of Long, Integer)
        Private LastCursor As Long

        ' Runs the query; Cursor is then a new number for its rows, on none yet.
        Public Sub OpenQuery(ByVal Sql As String, ByVal Parameters As Object, ByVal SelectMode As SelectModeEnum, ByRef Cursor As Long)
            LastCursor += 1
            Cursor = LastCursor
            Cursors(Cursor) = PdmDb.Table(PdmDb.Rewrite(Sql))
            Positions(Cursor) = -1
        End Sub

        ' Puts the cursor on its first row; False when there is none.
        Public Function GoFirstQueryRecord(ByVal Cursor As Long) As Boolean
            Positions(Cursor) = 0
            Return Cursors(Cursor).Rows.Count > 0
        End Function

        ' Closes the cursor: its rows are let go.
        Public Sub CloseQuery(ByVal Cursor As Long)
            Cursors.Remove(Cursor)
            Positions.Remove(Cursor)
        End Sub

        ' Adds the cursor's row to the list (see ISmRecordList.AppendRow).
        Public Sub AppendRecordFromDBCursor(ByVal Cursor As Long, ByVal List As ISmRecordList)
            Dim Rows As DataTable = Cursors(Cursor)
            If Positions(Cursor) < 0 OrElse Positions(Cursor) >= Rows.Rows.Count Then Return
            List.AppendRow(Rows.Rows(Positions(Cursor)))
        End Sub
    End Class

    Partial Public Class SmConfig
        ' The user's home folder: work files go under it.
        Public ReadOnly HomeDirectory As String = Path.GetTempPath()
    End Class

    Partial Public Class ISmSession
        Public ReadOnly Database As New SmDatabase
        Public ReadOnly DatabaseConnection As New SmDatabaseConnection
        Public ReadOnly Config As New SmConfig
        Public ReadOnly ApplicationName As String = "SmarTeam"

        ' The session's services by name ("SmUtil.SmSessionUtil", "SmartFlow.SmFlowStore").
        Public Function Services(ByVal Name As String) As Object
            Select Case Name
                Case "SmUtil.SmSessionUtil"
                    Return New SmUtil.SmSessionUtil(Me)
                Case "SmartFlow.SmFlowStore"
                    Return New SmartFlow.SmFlowStore(Me)
            End Select
            Throw New ArgumentException("No service " & Name)
        End Function
    End Class

End Namespace

Namespace SmarTeam.Std.SystemConfiguration.Service.Client

    ' Configuration sets for a user, site, application and database: the same files as
    ' Foundation.Configuration; a key with child elements gives its element, any other its text.
    Public Class ConfigurationHelper
        Public Function Create(ByVal UserId As String, ByVal SiteId As String, ByVal ApplicationName As String, ByVal DatabaseUri As String, ByVal Extra As String) As ConfigurationSet
            Return New ConfigurationSet
        End Function
    End Class

    Public Class ConfigurationSet
        Default Public ReadOnly Property Item(ByVal SetName As String, ByVal Key As String) As Object
            Get
                Dim Node As XmlElement = Global.SmarTeam.Std.Foundation.Configuration.Element(SetName, Key)
                If Node Is Nothing Then Return Nothing
                If Node.SelectSingleNode("*") IsNot Nothing Then Return Node
                Return Node.InnerText
            End Get
        End Property
    End Class

End Namespace
