' Recreates weighted links between document objects and work-breakdown objects by reading existing
' link rows from a link class's table. CopyLinkClass holds a session, and Copy walks each WBS
' item, finds rows in which the task side matches that item's OrgObjectID, and matches the other
' side against keys in the Doc collection. Each match becomes a new link from the document object
' to the WBS object, carrying over CN_WEIGHT. Both columns of the link table are searched, so rows
' are found whichever side holds the task.
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic

Public Class CopyLinkClass

    ''' <summary>
    ''' Shared by every call to Copy for object retrieval, metadata lookups and queries.
    ''' </summary>
    Dim SmSession As ISmSession

    Sub New(ByRef _SmSession As ISmSession)
        SmSession = _SmSession
    End Sub

    ''' <summary>
    ''' Does nothing unless both collections hold at least one item.
    ''' </summary>
    Function Copy(ByRef Doc As DOCClass, ByRef WBS As WBSClass)
        If Doc.ObjectCollection.Count > 0 And WBS.ObjectCollection.Count > 0 Then
            Dim Behavior As ISmBehavior
            Dim obj As STObject
            Dim i As Integer, z As Integer
            Dim ob1, ob2, LinkO As ISmObject
            Dim q As ISmSimpleQuery
            Dim NewBehavior As ISmBehavior


            Dim CLASS_ID_TEMP As String
            Dim q2 As ISmSimpleQuery
            Dim NewClassesCollection As ISmClasses
            Dim ClassIDto As Integer
            Dim WBSLINK As STObject


            Behavior = SmSession.ObjectStore.DefaultBehavior
            ' A clone is used so the session's default behavior is left unchanged: operations are
            ' auto-confirmed, authorization checks are off and scripts do not run for the links
            ' created below.
            NewBehavior = Behavior.Clone()
            NewBehavior.ConfirmOperations = ConfirmOperationEnum.SmConfirmOperationYesToAll
            NewBehavior.CheckAuthorization = False
            NewBehavior.InvokeScripts = False

            ' Class id of the class whose real name GetRealName returns for "TASK_CLASS"; the
            ' queries filter on it for the task side of each row.
            ClassIDto = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "TASK_CLASS")).ClassId

            If WBS.ObjectCollection.Count > 0 Then

                ob1 = SmSession.ObjectStore.RetrieveObject(Doc.ObjectCollection.Item(1).ClassID, Doc.ObjectCollection.Item(1).ObjectID)
                ob2 = SmSession.ObjectStore.RetrieveObject(WBS.ObjectCollection.Item(1).ClassID, WBS.ObjectCollection.Item(1).ObjectID)
                ' The link class is chosen from the first item of each collection only, and
                ' element 0 of the result is used for every link made. Nothing is linked if the
                ' result is empty.
                NewClassesCollection = SmSession.ObjectStore.GetPossibleLinkClassesBetweenObjects(ob1, ob2)
                If NewClassesCollection.Count > 0 Then

                    ' The object collections are 1-based, hence z + 1, while NewClassesCollection
                    ' is indexed from 0.
                    For z = 0 To WBS.ObjectCollection.Count - 1
                        WBSLINK = WBS.ObjectCollection.Item(z + 1)
                        If Not WBSLINK Is Nothing Then
                            q2 = SmSession.ObjectStore.NewSimpleQuery
                            q2.SelectStatement = "SELECT CLASS_ID1, OBJECT_ID1, CLASS_ID2, OBJECT_ID2, CN_WEIGHT FROM " & NewClassesCollection(0).TableName & " WHERE "
                            With q2
                                .SelectStatement = .SelectStatement + "CLASS_ID2 = " & ClassIDto.ToString() + " AND " & "OBJECT_ID2 =" & WBSLINK.OrgObjectID.ToString()
                            End With
                            q2.Run()

                            For i = 0 To q2.QueryResult.RecordCount - 1
                                ' OBJECT_ID1 is used as a key into Doc; rows whose object is not
                                ' in Doc are skipped. For example, a row with OBJECT_ID1 42 and
                                ' CN_WEIGHT 5 links Doc's item "42" to WBSLINK with weight 5.
                                obj = If(Doc.ObjectCollection.Contains(q2.QueryResult.ValueAsString("OBJECT_ID1", i)), Doc.ObjectCollection.Item(q2.QueryResult.ValueAsString("OBJECT_ID1", i)), Nothing)
                                If Not obj Is Nothing Then
                                    ob1 = SmSession.ObjectStore.RetrieveObject(obj.ClassID, obj.ObjectID)
                                    ob2 = SmSession.ObjectStore.RetrieveObject(WBSLINK.ClassID, WBSLINK.ObjectID)
                                    If Not (ob2 Is Nothing Or ob1 Is Nothing) Then
                                        ' The new link always runs from the document object (ob1)
                                        ' to the WBS object (ob2), whichever column the match came
                                        ' from.
                                        LinkO = ob1.LinkOneLevelEx(NewClassesCollection(0).ClassId, ob2, Nothing, NewBehavior)
                                        LinkO.Data.Value("CN_WEIGHT") = q2.QueryResult.ValueAsString("CN_WEIGHT", i)
                                        LinkO.UpdateEx(NewBehavior)
                                    End If
                                End If
                            Next i


                            ' The same search in the other direction, with the task in the
                            ' CLASS_ID1/OBJECT_ID1 columns.
                            q2.SelectStatement = "SELECT CLASS_ID1, OBJECT_ID1, CLASS_ID2, OBJECT_ID2, CN_WEIGHT  FROM " & NewClassesCollection(0).TableName & " WHERE "
                            With q2
                                .SelectStatement = .SelectStatement + "CLASS_ID1 = " & ClassIDto.ToString() + " AND " & "OBJECT_ID1 =" & WBSLINK.OrgObjectID.ToString()
                            End With
                            q2.Run()

                            For i = 0 To q2.QueryResult.RecordCount - 1
                                ' Here the document side of the row is OBJECT_ID2.
                                obj = If(Doc.ObjectCollection.Contains(q2.QueryResult.ValueAsString("OBJECT_ID2", i)), Doc.ObjectCollection.Item(q2.QueryResult.ValueAsString("OBJECT_ID2", i)), Nothing)
                                If Not obj Is Nothing Then
                                    ob1 = SmSession.ObjectStore.RetrieveObject(obj.ClassID, obj.ObjectID)
                                    ob2 = SmSession.ObjectStore.RetrieveObject(WBSLINK.ClassID, WBSLINK.ObjectID)
                                    If Not (ob2 Is Nothing Or ob1 Is Nothing) Then
                                        LinkO = ob1.LinkOneLevelEx(NewClassesCollection(0).ClassId, ob2, Nothing, NewBehavior)
                                        LinkO.Data.Value("CN_WEIGHT") = q2.QueryResult.ValueAsString("CN_WEIGHT", i)
                                        LinkO.UpdateEx(NewBehavior)
                                    End If
                                End If
                            Next i

                        End If
                    Next z
                End If
            End If
        End If
    End Function

End Class
