' Stand-in for the PDM system's attribute queries (SmApplic): a query definition's "F" role names the
' class; its conditions (attribute, comparison, value; "*" in a value matches any text), sort order
' and revision filter select objects of that class or of a class below it, and the result holds
' their data, one record each.
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList

Namespace SmarTeam.Std.Interop.SmarTeam.SmApplic

    Partial Public Class ISmQueryRoles
        ' The class the role names first; 0 when it names none.
        Friend Function ClassOf(ByVal Role As String) As Integer
            Return Items.Where(Function(R) R.Value = Role).Select(Function(R) R.Key).FirstOrDefault()
        End Function
    End Class

    Partial Public Class ISmQueryDefinition
        Public ReadOnly Where As New ISmWhere
        Public ReadOnly OrderBy As New ISmOrderBy
        Public ReadOnly FilterRoles As New ISmFilterRoles
    End Class

    Public Class ISmWhere
        Friend ReadOnly Items As New List(Of String())

        ' Logic joins the condition to those before it ("", "AND" or "OR"). The argument before the
        ' role is never given by the callers.
        Public Sub Add(ByVal Logic As String, ByVal Attribute As String, ByVal Comparison As String, ByVal Value As Object, Optional ByVal Unused As Object = Nothing, Optional ByVal Role As String = "F")
            Items.Add(New String() {Logic, Attribute, Comparison, CStr(Value)})
        End Sub

        Public Sub Clear()
            Items.Clear()
        End Sub
    End Class

    Public Class ISmOrderBy
        Friend ReadOnly Items As New List(Of KeyValuePair(Of String, Integer))

        ' Order 1 sorts upwards, any other downwards. The argument before the role is never given.
        Public Sub Add(ByVal Attribute As String, ByVal Order As Integer, Optional ByVal Unused As Object = Nothing, Optional ByVal Role As String = "F")
            Items.Add(New KeyValuePair(Of String, Integer)(Attribute, Order))
        End Sub
    End Class

    ' Revision filters: approved only keeps objects in state Released, checked out only those in
    ' state Checked Out. The dates and flags are only kept.
    Public Class ISmFilterRoles
        Friend Filter As RevisionFilterEnum = RevisionFilterEnum.rfeNone

        Public Sub Add(ByVal ByDate As Boolean, ByVal FromDate As Date, ByVal ToDate As Date, ByVal Latest As Boolean, ByVal Filter As RevisionFilterEnum, ByVal Role As String)
            Me.Filter = Filter
        End Sub

        Friend Function Keeps(ByVal Obj As ISmObject) As Boolean
            Select Case Filter
                Case RevisionFilterEnum.smApprovedOnly
                    Return Obj.RetrieveDisplayValue("STATE") = "Released"
                Case RevisionFilterEnum.smCheckedOutOnly
                    Return Obj.RetrieveDisplayValue("STATE") = "Checked Out"
            End Select
            Return True
        End Function
    End Class

    Partial Public Class ISmQuery
        Friend Store As ISmObjectStore
        Public QueryResult As New SmRecordList(New DataTable)

        Private Shared ReadOnly Comparisons As String() = {"=", "<>", "<", ">", "<=", ">=", "like"}

        Public Sub Run()
            Dim Meta As ISmMetaInfo = Store.Session.MetaInfo
            Dim C As ISmClass = Meta.SmClass(CShort(QueryDefinition.Roles.ClassOf("F")))
            Dim Tables As List(Of String) = C.Tables()
            Dim Sql As String = "select t0.class_id, t0.object_id from " & Tables(0) & " t0"
            For i As Integer = 1 To Tables.Count - 1
                Sql &= " join " & Tables(i) & " t" & i & " on t" & i & ".object_id = t0.object_id"
            Next
            Dim Args As New List(Of Object) From {Meta.AllClasses().Where(Function(K) K.IsA(C.ClassId)).Select(Function(K) K.ClassId).ToArray()}
            Sql &= " where t0.class_id = any(@p0)"
            Dim Conditions As String = ""
            For Each W As String() In QueryDefinition.Where.Items
                Dim Logic As String = If(W(0).Trim().ToUpper() = "OR", " or ", " and ")
                Dim Cmp As String = W(2).Trim().ToLower()
                If Not Comparisons.Contains(Cmp) Then Throw New ArgumentException("No comparison " & W(2))
                Dim Value As String = W(3)
                If Value IsNot Nothing AndAlso Value.Contains("*") Then
                    Cmp = If(Cmp = "<>", "not like", "like")
                    Value = Value.Replace("*", "%")
                End If
                Args.Add(Value)
                Dim Condition As String = "cast(" & Column(C, Tables, W(1)) & " as text) " & Cmp & " @p" & (Args.Count - 1)
                Conditions &= If(Conditions = "", "", Logic) & Condition
            Next
            If Conditions <> "" Then Sql &= " and (" & Conditions & ")"
            Dim Orders As New List(Of String)
            For Each O As KeyValuePair(Of String, Integer) In QueryDefinition.OrderBy.Items
                Orders.Add(Column(C, Tables, O.Key) & If(O.Value = 1, "", " desc"))
            Next
            Orders.Add("t0.object_id")
            Sql &= " order by " & String.Join(", ", Orders)
            Dim Found As New List(Of ISmRecord)
            For Each Row As DataRow In PdmDb.Table(Sql, Args.ToArray()).Rows
                Dim Obj As ISmObject = Store.RetrieveObject(CShort(Row(0)), CInt(Row(1)))
                If QueryDefinition.FilterRoles.Keeps(Obj) Then Found.Add(Obj.Data)
            Next
            QueryResult = Records.ListOf(Found)
        End Sub

        ' The attribute's column, named with the alias of the table of the class that declares it.
        Private Function Column(ByVal C As ISmClass, ByVal Tables As List(Of String), ByVal AttrName As String) As String
            Dim A As ISmAttribute = C.Attribute(AttrName)
            If A Is Nothing Then
                If {"CLASS_ID", "OBJECT_ID"}.Contains(AttrName.ToUpper()) Then Return "t0." & AttrName
                Throw New ArgumentException(C.Name & " has no attribute " & AttrName)
            End If
            Return "t" & Tables.FindIndex(Function(T) String.Compare(T, A.SmClass.TableName, True) = 0) & "." & A.Name
        End Function

        ' The stand-in's user may see every object, so a behavior changes nothing.
        Public Sub RunEx(ByVal Behavior As ISmBehavior)
            Run()
        End Sub

        Public ReadOnly Property RecordCount As Integer
            Get
                Return QueryResult.RecordCount
            End Get
        End Property
    End Class

End Namespace
