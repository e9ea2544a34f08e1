' Stand-in for more of the PDM system's queries (SmApplic, SmRecList): select modes, query
' definitions with result attributes, and record lists read by index or as OLE dates.
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList

Namespace SmarTeam.Std.Interop.SmarTeam.SmApplic

    Partial Public Class ISmSimpleQuery
        Public SelectMode As SelectModeEnum
        Public MaxSelectedRecords As Integer = -1
    End Class

    ' The attributes a query definition selects (name and role); the stand-in's queries return whole
    ' objects, so they are only kept.
    Public Class ISmQueryResultAttributes
        Inherits List(Of String)

        Public Overloads Sub Add(ByVal Name As String, ByVal Role As String, Optional ByVal Distinct As Boolean = False)
            MyBase.Add(Name)
        End Sub
    End Class

    Partial Public Class ISmQueryDefinition
        Public ReadOnly [Select] As New ISmQueryResultAttributes
        Public RecordLimit As Integer
    End Class

    Partial Public Class ISmQuery
        Public ReadOnly QueryDefinition As New ISmQueryDefinition
    End Class

    Partial Public Class ISmObjectStore
        Public Function NewQuery() As ISmQuery
            Return New ISmQuery With {.Store = Me}
        End Function

        ' The objects whose CLASS_ID and OBJECT_ID the rows of a query result name.
        Public Function ObjectsFromData(ByVal Data As SmRecordList, Optional ByVal Retrieve As Boolean = True) As ISmObjects
            Dim Result As New ISmObjects
            For i As Integer = 0 To Data.RecordCount - 1
                Result.Add(RetrieveObject(CShort(Data.Value("CLASS_ID", i)), CInt(Data.Value("OBJECT_ID", i))))
            Next
            Return Result
        End Function
    End Class

End Namespace

Namespace SmarTeam.Std.Interop.SmarTeam.SmRecList

    Public Enum SmDataTypesEnum
        SM_DT_SMALLINT
        smDataTypeNumber
        smString
        smDate
        smTime
        smDateTime
        smBoolean
        smGuid
        smReference
    End Enum

    Partial Public Class ISmRecord
        ' Gives the record a place for a value of that name.
        Public Sub AddHeader(ByVal Name As String, ByVal Size As Integer, ByVal Type As SmDataTypesEnum)
            If Not Headers.HeaderExists(Name) Then Value(Name) = DBNull.Value
        End Sub
    End Class

    Partial Public Class ISmRecordList
        ' Gives the list a column of that name.
        Public Sub AddHeader(ByVal Name As String, ByVal Size As Integer, ByVal Type As SmDataTypesEnum)
            If Not Rows.Columns.Contains(Name) Then Rows.Columns.Add(Name)
        End Sub

        ' A date column as its OLE date, as ValueAsDate gives it.
        Public Function ValueAsDouble(ByVal Name As String, ByVal Row As Integer) As Double
            Dim v As Object = Value(Name, Row)
            If TypeOf v Is Date Then Return ValueAsDate(Name, Row)
            Return CDbl(v)
        End Function

        Public Function ValueAsBoolean(ByVal Name As String, ByVal Row As Integer) As Boolean
            Return CBool(Value(Name, Row))
        End Function

        Public Function ValueByIndex(ByVal Column As Integer, ByVal Row As Integer) As Object
            Return Rows.Rows(Row)(Column)
        End Function

        ' A date column as an OLE date; 0 when empty.
        Public Function ValueAsDate(ByVal Name As String, ByVal Row As Integer) As Double
            Dim v As Object = Value(Name, Row)
            If v Is Nothing Then Return 0
            Return CDate(v).ToOADate()
        End Function
    End Class

End Namespace
