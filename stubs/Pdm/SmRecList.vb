' Stand-in for the PDM system's record lists (SmRecList): records of named values, matched without
' regard to case, and lists of them as queries return them.
Namespace SmarTeam.Std.Interop.SmarTeam.SmRecList

    Partial Public Class ISmRecord
        Friend ReadOnly Names As New List(Of String)
        Friend ReadOnly Values As New List(Of Object)

        Friend Function IndexOf(ByVal Name As String) As Integer
            Return Names.FindIndex(Function(N) String.Compare(N, Name, True) = 0)
        End Function

        ' DBNull for NULL and for a name the record doesn't hold; Nothing for an attribute that an
        ' object's AddAllAttributes gave a place and nothing has set.
        Default Public Property Value(ByVal Name As String) As Object
            Get
                Dim i As Integer = IndexOf(Name)
                If i < 0 Then Return DBNull.Value
                Return Values(i)
            End Get
            Set(ByVal v As Object)
                Dim i As Integer = IndexOf(Name)
                If i < 0 Then
                    Names.Add(Name.ToUpper())
                    Values.Add(v)
                Else
                    Values(i) = v
                End If
            End Set
        End Property

        Public Property ValueAsString(ByVal Name As String) As String
            Get
                Dim v As Object = Value(Name)
                If TypeOf v Is DBNull Then Return Nothing
                Return CStr(v)
            End Get
            Set(ByVal v As String)
                Value(Name) = v
            End Set
        End Property

        Public Property ValueAsInteger(ByVal Name As String) As Integer
            Get
                Dim v As Object = Value(Name)
                If TypeOf v Is DBNull Then Return 0
                Return CInt(v)
            End Get
            Set(ByVal v As Integer)
                Value(Name) = v
            End Set
        End Property

        Public Property ValueAsSmallInt(ByVal Name As String) As Short
            Get
                Return CShort(ValueAsInteger(Name))
            End Get
            Set(ByVal v As Short)
                Value(Name) = v
            End Set
        End Property

        Public Property ValueAsDouble(ByVal Name As String) As Double
            Get
                Dim v As Object = Value(Name)
                If v Is Nothing OrElse TypeOf v Is DBNull Then Return -1
                If TypeOf v Is Date Then Return ValueAsDate(Name)
                Return CDbl(v)
            End Get
            Set(ByVal v As Double)
                Value(Name) = v
            End Set
        End Property

        Public Property ValueAsBoolean(ByVal Name As String) As Boolean
            Get
                Dim v As Object = Value(Name)
                If TypeOf v Is DBNull Then Return False
                Return CBool(v)
            End Get
            Set(ByVal v As Boolean)
                Value(Name) = v
            End Set
        End Property

        ' An OLE date; 0 is the empty date, kept as Date.MinValue (year 1).
        Public Property ValueAsDate(ByVal Name As String) As Double
            Get
                Dim v As Object = Value(Name)
                If TypeOf v Is DBNull OrElse CDate(v) = Date.MinValue Then Return 0
                Return CDate(v).ToOADate()
            End Get
            Set(ByVal v As Double)
                Value(Name) = If(v = 0, Date.MinValue, Date.FromOADate(v))
            End Set
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return Names.Count
            End Get
        End Property

        Public ReadOnly Property Headers As SmHeaders
            Get
                Return New SmHeaders(Me)
            End Get
        End Property

        Public Function Clone() As SmRecord
            Dim Copy As New SmRecord
            Copy.Names.AddRange(Names)
            Copy.Values.AddRange(Values)
            Return Copy
        End Function
    End Class

    Public Class SmRecord
        Inherits ISmRecord
    End Class

    Partial Public Class SmHeaders
        Private ReadOnly Record As ISmRecord

        Friend Sub New(ByVal Record As ISmRecord)
            Me.Record = Record
        End Sub

        Public Function HeaderExists(ByVal Name As String) As Boolean
            Return Record.IndexOf(Name) >= 0
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return Record.Names.Count
            End Get
        End Property
    End Class

    ' Rows of a query: Value(column, row) with the column name matched without regard to case.
    Partial Public Class ISmRecordList
        Private ReadOnly Rows As DataTable

        Friend Sub New(ByVal Rows As DataTable)
            Me.Rows = Rows
        End Sub

        Public ReadOnly Property RecordCount As Integer
            Get
                Return Rows.Rows.Count
            End Get
        End Property

        ' Nothing for NULL, as the callers test it (Is Nothing; IsDBNull(v) Or v = "").
        Public Property Value(ByVal Name As String, ByVal Row As Integer) As Object
            Get
                Dim v As Object = Rows.Rows(Row)(Name)
                If TypeOf v Is DBNull Then Return Nothing
                Return v
            End Get
            Set(ByVal v As Object)
                ' A list that the caller fills grows to the row it writes.
                Do While Rows.Rows.Count <= Row
                    Rows.Rows.Add(Rows.NewRow())
                Loop
                Rows.Rows(Row)(Name) = v
            End Set
        End Property

        Public Property ValueAsString(ByVal Name As String, ByVal Row As Integer) As String
            Get
                Return CStr(Value(Name, Row))
            End Get
            Set(ByVal v As String)
                Value(Name, Row) = v
            End Set
        End Property

        Public Function ValueAsInteger(ByVal Name As String, ByVal Row As Integer) As Integer
            Return CInt(Value(Name, Row))
        End Function

        Public Function GetRecord(ByVal Row As Integer) As SmRecord
            Dim Record As New SmRecord
            For Each Col As DataColumn In Rows.Columns
                Record.Value(Col.ColumnName) = Rows.Rows(Row)(Col)
            Next
            Return Record
        End Function

        Public Sub Clear()
            Rows.Clear()
        End Sub
    End Class

    Public Class SmRecordList
        Inherits ISmRecordList

        Public Sub New()
            MyBase.New(New DataTable)
        End Sub

        Friend Sub New(ByVal Rows As DataTable)
            MyBase.New(Rows)
        End Sub
    End Class

End Namespace
