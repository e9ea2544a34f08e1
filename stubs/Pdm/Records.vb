' Stand-in for more of the PDM system's record lists (SmRecList): small integers by row, a record's
' headers by name or index, record lists made from records, and rows added from a query's cursor.
Namespace SmarTeam.Std.Interop.SmarTeam.SmRecList

    Partial Public Class ISmRecordList
        Public Function ValueAsSmallInt(ByVal Name As String, ByVal Row As Integer) As Short
            Return CShort(ValueAsInteger(Name, Row))
        End Function

        ' Adds a query's row: a list with no columns takes the row's; each column of the list takes
        ' the row's value of the same name, or where the row has none, the value in the same place.
        Friend Sub AppendRow(ByVal Source As DataRow)
            If Rows.Columns.Count = 0 Then
                For Each Col As DataColumn In Source.Table.Columns
                    Rows.Columns.Add(Col.ColumnName, GetType(Object))
                Next
            End If
            Dim Row As DataRow = Rows.NewRow()
            For i As Integer = 0 To Rows.Columns.Count - 1
                Dim Name As String = Rows.Columns(i).ColumnName
                If Source.Table.Columns.Contains(Name) Then
                    Row(i) = Source(Name)
                ElseIf i < Source.Table.Columns.Count Then
                    Row(i) = Source(i)
                End If
            Next
            Rows.Rows.Add(Row)
        End Sub
    End Class

    Partial Public Class SmHeaders
        Public Function ItemByName(ByVal Name As String) As ISmRecordListHeader
            Dim i As Integer = Record.IndexOf(Name)
            If i < 0 Then Return Nothing
            Return ItemByIndex(i)
        End Function

        Public Function ItemByIndex(ByVal Index As Integer) As ISmRecordListHeader
            Return New ISmRecordListHeader(Record.Names(Index), Record.Values(Index))
        End Function
    End Class

    ' A value's name, size and type, as the value it holds shows them: text is its length, a number
    ' four bytes.
    Public Class ISmRecordListHeader
        Public ReadOnly Name As String
        Public ReadOnly ValueSize As Integer
        Public ReadOnly ValueType As SmDataTypesEnum

        Friend Sub New(ByVal Name As String, ByVal Value As Object)
            Me.Name = Name
            ValueSize = 4
            Select Case True
                Case TypeOf Value Is String
                    ValueType = SmDataTypesEnum.smString
                    ValueSize = CStr(Value).Length
                Case TypeOf Value Is Date
                    ValueType = SmDataTypesEnum.smDateTime
                Case TypeOf Value Is Boolean
                    ValueType = SmDataTypesEnum.smBoolean
                Case TypeOf Value Is Guid
                    ValueType = SmDataTypesEnum.smGuid
                Case TypeOf Value Is Short
                    ValueType = SmDataTypesEnum.SM_DT_SMALLINT
                    ValueSize = 2
                Case Else
                    ValueType = SmDataTypesEnum.smDataTypeNumber
            End Select
        End Sub
    End Class

    Friend Module Records
        ' A record list of the records, with a column for every name any of them holds.
        Friend Function ListOf(ByVal Items As IEnumerable(Of ISmRecord)) As SmRecordList
            Dim Table As New DataTable
            For Each R As ISmRecord In Items
                For Each N As String In R.Names
                    If Not Table.Columns.Contains(N) Then Table.Columns.Add(N, GetType(Object))
                Next
            Next
            For Each R As ISmRecord In Items
                Dim Row As DataRow = Table.NewRow()
                For i As Integer = 0 To R.Names.Count - 1
                    Row(R.Names(i)) = If(R.Values(i), DBNull.Value)
                Next
                Table.Rows.Add(Row)
            Next
            Return New SmRecordList(Table)
        End Function
    End Module

End Namespace
