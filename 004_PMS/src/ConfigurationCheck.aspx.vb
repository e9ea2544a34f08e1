' Checks that the classes, attributes and sequences this module relies on exist in the current
' session's metadata, and renders the outcome as HTML table rows. Page_Load resolves each logical
' key to a real name through PMSModule.GetRealName. It reads XML sections through
' PMSModule.GetRealXML for the configured copy fields, OEM attributes and deliverables. Every
' check appends one row holding the label and OK or KO to a single string. That string reaches the
' page only at the very end, through the Literal control. If an exception escapes the inner
' handlers, SmShowAlert reports it instead and the Literal keeps no rows.
Imports System.Xml
Imports SmarTeam.Std.Foundation

Partial Class ConfigurationCheck
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Taken from SessionUtility.SmSession on each load; every metadata, sequence and XML lookup
    ''' below goes through this one session.
    ''' </summary>
    Protected SmSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSession

    Private MyNlsUtility As NlsUtility
    Private nCount1, nCount2, nCount3 As Integer
    ''' <summary>
    ''' The checks run in a fixed sequence, and the rows appear in that same sequence. Each block
    ''' reassigns sMetaInfo with its own lookup before using it, so a missing class in one block
    ''' never affects the blocks after it.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' The rows are only kept in a local string until the end, so any failure caught by the
        ' outer Catch throws away every row built so far, not just the failing one.
        Try
            ' These three headers ask browsers and proxies not to cache the response, so reloading
            ' the page reruns the checks against the current configuration instead of showing an
            ' older result.
            Response.AddHeader("Cache-Control", "no-cache")
            Response.AddHeader("Expires", "-1")
            Response.AddHeader("Pragma", "no-cache")

            SmSession = SessionUtility.SmSession
            MyNlsUtility = New NlsUtility

            Dim sPage As String = Request.QueryString("nb")
            ' Collects every row. Each row has three cells: the label, then OK or KO followed by a
            ' tab, then an empty cell. The string holds only <tr> elements, so the surrounding
            ' page markup has to provide the enclosing table.
            Dim sChackString As String = ""
            Dim sMetaInfo As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmClass
            ' Declared at method scope because every inner loop over field children reuses it as
            ' its counter.
            Dim j As Integer

            'Project Class
            sMetaInfo = CType(SmSession.MetaInfo, SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmMetaInfo).SmClassByName(PMSModule.GetRealName(SmSession, "PRJ_CLASS"))
            ' When the class itself is missing, only its one KO row is written and its attribute
            ' checks are skipped entirely. For example, a missing PRJ_CLASS gives one row instead
            ' of four, so the attribute rows disappear rather than showing as KO.
            If sMetaInfo Is Nothing Then
                sChackString = sChackString & "<tr><td>" & " PRJ_CLASS " & "</td><td>" & " KO" & vbTab & "</td><td>" & "</td></tr>"
            Else
                sChackString = sChackString & "<tr><td>" & " PRJ_CLASS " & "</td><td>" & " OK" & vbTab & "</td><td>" & "</td></tr>"

                ' The attribute is looked up by the real name that GetRealName returns, but the
                ' row is labelled with the logical key. A KO row therefore names the key, not the
                ' actual attribute name that was missing.
                If Not sMetaInfo.AttributeExists(PMSModule.GetRealName(SmSession, "PRJ_ID")) Then
                    sChackString = sChackString & "<tr><td>" & " PRJ_ID " & "</td><td>" & " KO" & vbTab & "</td><td>" & "</td></tr>"
                Else
                    sChackString = sChackString & "<tr><td>" & " PRJ_ID " & "</td><td>" & " OK" & vbTab & "</td><td>" & "</td></tr>"
                End If
                If Not sMetaInfo.AttributeExists(PMSModule.GetRealName(SmSession, "PRJ_CODE")) Then
                    sChackString = sChackString & "<tr><td>" & " PRJ_CODE " & "</td><td>" & " KO" & vbTab & "</td><td>" & "</td></tr>"
                Else
                    sChackString = sChackString & "<tr><td>" & " PRJ_CODE " & "</td><td>" & " OK" & vbTab & "</td><td>" & "</td></tr>"
                End If
                If Not sMetaInfo.AttributeExists(PMSModule.GetRealName(SmSession, "PRJ_NAME")) Then
                    sChackString = sChackString & "<tr><td>" & " PRJ_NAME " & "</td><td>" & " KO" & vbTab & "</td><td>" & "</td></tr>"
                Else
                    sChackString = sChackString & "<tr><td>" & " PRJ_NAME " & "</td><td>" & " OK" & vbTab & "</td><td>" & "</td></tr>"
                End If

            End If

            'FolderClass
            sMetaInfo = CType(SmSession.MetaInfo, SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmMetaInfo).SmClassByName(PMSModule.GetRealName(SmSession, "PRJ_FOLDER_CLASS"))
            If sMetaInfo Is Nothing Then
                sChackString = sChackString & "<tr><td>" & " PRJ_FOLDER_CLASS " & "</td><td>" & " KO" & vbTab & "</td><td>" & "</td></tr>"
            Else
                sChackString = sChackString & "<tr><td>" & " PRJ_FOLDER_CLASS " & "</td><td>" & " OK" & vbTab & "</td><td>" & "</td></tr>"

            End If

            'PRJ_LEAF_CLASS
            sMetaInfo = CType(SmSession.MetaInfo, SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmMetaInfo).SmClassByName(PMSModule.GetRealName(SmSession, "PRJ_LEAF_CLASS"))
            If sMetaInfo Is Nothing Then
                sChackString = sChackString & "<tr><td>" & " PRJ_LEAF_CLASS " & "</td><td>" & " KO" & vbTab & "</td><td>" & "</td></tr>"
            Else
                sChackString = sChackString & "<tr><td>" & " PRJ_LEAF_CLASS " & "</td><td>" & " OK" & vbTab & "</td><td>" & "</td></tr>"

                If Not sMetaInfo.AttributeExists(PMSModule.GetRealName(SmSession, "PRJ_START")) Then
                    sChackString = sChackString & "<tr><td>" & " PRJ_START " & "</td><td>" & " KO" & vbTab & "</td><td>" & "</td></tr>"
                Else
                    sChackString = sChackString & "<tr><td>" & " PRJ_START " & "</td><td>" & " OK" & vbTab & "</td><td>" & "</td></tr>"
                End If
                If Not sMetaInfo.AttributeExists(PMSModule.GetRealName(SmSession, "PRJ_END")) Then
                    sChackString = sChackString & "<tr><td>" & " PRJ_END " & "</td><td>" & " KO" & vbTab & "</td><td>" & "</td></tr>"
                Else
                    sChackString = sChackString & "<tr><td>" & " PRJ_END " & "</td><td>" & " OK" & vbTab & "</td><td>" & "</td></tr>"
                End If


            End If

            'Document Class
            sMetaInfo = CType(SmSession.MetaInfo, SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmMetaInfo).SmClassByName(PMSModule.GetRealName(SmSession, "DOC_CLASS"))
            If sMetaInfo Is Nothing Then
                sChackString = sChackString & "<tr><td>" & " DOC_CLASS " & "</td><td>" & " KO" & vbTab & "</td><td>" & "</td></tr>"
            Else
                sChackString = sChackString & "<tr><td>" & " DOC_CLASS " & "</td><td>" & " OK" & vbTab & "</td><td>" & "</td></tr>"

                If Not sMetaInfo.AttributeExists(PMSModule.GetRealName(SmSession, "DOC_ID")) Then
                    sChackString = sChackString & "<tr><td>" & " DOC_ID " & "</td><td>" & " KO" & vbTab & "</td><td>" & "</td></tr>"
                Else
                    sChackString = sChackString & "<tr><td>" & " DOC_ID " & "</td><td>" & " OK" & vbTab & "</td><td>" & "</td></tr>"
                End If
                If Not sMetaInfo.AttributeExists(PMSModule.GetRealName(SmSession, "DOC_NAME")) Then
                    sChackString = sChackString & "<tr><td>" & " DOC_NAME " & "</td><td>" & " KO" & vbTab & "</td><td>" & "</td></tr>"
                Else
                    sChackString = sChackString & "<tr><td>" & " DOC_NAME " & "</td><td>" & " OK" & vbTab & "</td><td>" & "</td></tr>"
                End If

                ' The CopyFields section is matched by comparing each child's ClassName with the
                ' class's actual Name, not with the logical key. Only matching children add rows,
                ' one per field, and each row is labelled with the field's own text.
                Dim sXMLNode As XmlElement = PMSModule.GetRealXML(SmSession, "CopyFields")
                ' This loop has no Try of its own: a child without ClassName or fields makes Item
                ' return Nothing, InnerText then throws, and the outer Catch ends the whole check
                ' before Literal is set. A Nothing lookup skips this check without adding any row.
                If Not sXMLNode Is Nothing Then
                For i As Integer = 0 To sXMLNode.ChildNodes.Count - 1
                    If sXMLNode.ChildNodes(i).Item("ClassName").InnerText = sMetaInfo.Name Then
                        For j = 0 To sXMLNode.ChildNodes(i).Item("fields").ChildNodes.Count - 1
                            If Not sMetaInfo.AttributeExists(sXMLNode.ChildNodes(i).Item("fields").ChildNodes.Item(j).InnerText) Then
                                sChackString = sChackString & "<tr><td>" & sXMLNode.ChildNodes(i).Item("fields").ChildNodes.Item(j).InnerText & " </td><td>" & " KO" & vbTab & "</td><td>" & "</td></tr>"
                            Else
                                sChackString = sChackString & "<tr><td>" & sXMLNode.ChildNodes(i).Item("fields").ChildNodes.Item(j).InnerText & " </td><td>" & " OK" & vbTab & "</td><td>" & "</td></tr>"
                            End If
                        Next
                    End If
                Next
                End If
            End If

            'DOC_FOLDER_CLASS
            sMetaInfo = CType(SmSession.MetaInfo, SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmMetaInfo).SmClassByName(PMSModule.GetRealName(SmSession, "DOC_FOLDER_CLASS"))
            If sMetaInfo Is Nothing Then
                sChackString = sChackString & "<tr><td>" & " DOC_FOLDER_CLASS " & "</td><td>" & " KO" & vbTab & "</td><td>" & "</td></tr>"
            Else
                sChackString = sChackString & "<tr><td>" & " DOC_FOLDER_CLASS " & "</td><td>" & " OK" & vbTab & "</td><td>" & "</td></tr>"

            End If


            'PMS Class

            sMetaInfo = CType(SmSession.MetaInfo, SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmMetaInfo).SmClassByName(PMSModule.GetRealName(SmSession, "PMS_CLASS"))
            If sMetaInfo Is Nothing Then
                sChackString = sChackString & "<tr><td>" & " PMS_CLASS " & "</td><td>" & " KO" & vbTab & "</td><td>" & "</td></tr>"
            Else
                sChackString = sChackString & "<tr><td>" & " PMS_CLASS " & "</td><td>" & " OK" & vbTab & "</td><td>" & "</td></tr>"

                If Not sMetaInfo.AttributeExists(PMSModule.GetRealName(SmSession, "PMS_ID")) Then
                    sChackString = sChackString & "<tr><td>" & " PMS_ID " & "</td><td>" & " KO" & vbTab & "</td><td>" & "</td></tr>"
                Else
                    sChackString = sChackString & "<tr><td>" & " PMS_ID " & "</td><td>" & " OK" & vbTab & "</td><td>" & "</td></tr>"
                End If
                If Not sMetaInfo.AttributeExists(PMSModule.GetRealName(SmSession, "PMS_NAME")) Then
                    sChackString = sChackString & "<tr><td>" & " PMS_NAME " & "</td><td>" & " KO" & vbTab & "</td><td>" & "</td></tr>"
                Else
                    sChackString = sChackString & "<tr><td>" & " PMS_NAME " & "</td><td>" & " OK" & vbTab & "</td><td>" & "</td></tr>"
                End If

                ' Works the same way as the document-class copy-field check. This block also has
                ' no Try of its own, so a malformed CopyFields child aborts the whole page here,
                ' just as it would in the document-class block.
                Dim sXMLNode As XmlElement = PMSModule.GetRealXML(SmSession, "CopyFields")
                If Not sXMLNode Is Nothing Then
                For i As Integer = 0 To sXMLNode.ChildNodes.Count - 1
                    If sXMLNode.ChildNodes(i).Item("ClassName").InnerText = sMetaInfo.Name Then
                        For j = 0 To sXMLNode.ChildNodes(i).Item("fields").ChildNodes.Count - 1
                            If Not sMetaInfo.AttributeExists(sXMLNode.ChildNodes(i).Item("fields").ChildNodes.Item(j).InnerText) Then
                                sChackString = sChackString & "<tr><td>" & sXMLNode.ChildNodes(i).Item("fields").ChildNodes.Item(j).InnerText & " </td><td>" & " KO" & vbTab & "</td><td>" & "</td></tr>"
                            Else
                                sChackString = sChackString & "<tr><td>" & sXMLNode.ChildNodes(i).Item("fields").ChildNodes.Item(j).InnerText & " </td><td>" & " OK" & vbTab & "</td><td>" & "</td></tr>"
                            End If
                        Next
                    End If
                Next
                End If

            End If

            'TASK_CLASS
            sMetaInfo = CType(SmSession.MetaInfo, SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmMetaInfo).SmClassByName(PMSModule.GetRealName(SmSession, "TASK_CLASS"))
            If sMetaInfo Is Nothing Then
                sChackString = sChackString & "<tr><td>" & " TASK_CLASS " & "</td><td>" & " KO" & vbTab & "</td><td>" & "</td></tr>"
            Else
                sChackString = sChackString & "<tr><td>" & " TASK_CLASS " & "</td><td>" & " OK" & vbTab & "</td><td>" & "</td></tr>"

                ' This Try applies only to the task class. A failure here adds a single "OEMs KO"
                ' row and the checks go on. Any attribute rows already added before the failure
                ' stay in the output.
                Try
                    Dim sXMLNode As XmlElement = PMSModule.GetRealXML(SmSession, "OEMs")
                    If Not sXMLNode Is Nothing Then
                        For i As Integer = 0 To sXMLNode.ChildNodes.Count - 1
                            ' Unlike CopyFields, the OEMs entries are not filtered by class. The
                            ' AttributeName of every child is checked against the task class.
                            If Not sMetaInfo.AttributeExists(sXMLNode.ChildNodes(i).Item("AttributeName").InnerText) Then
                                sChackString = sChackString & "<tr><td>" & sXMLNode.ChildNodes(i).Item("AttributeName").InnerText & " </td><td>" & " KO" & vbTab & "</td><td>" & "</td></tr>"
                            Else
                                sChackString = sChackString & "<tr><td>" & sXMLNode.ChildNodes(i).Item("AttributeName").InnerText & " </td><td>" & " OK" & vbTab & "</td><td>" & "</td></tr>"
                            End If
                        Next
                    End If
                Catch
                    sChackString = sChackString & "<tr><td>" & "OEMs" & "</td><td>" & " KO" & vbTab & "</td><td>" & "</td></tr>"
                End Try

                Try
                    ' There is no Nothing check on this lookup. A missing CopyFields section makes
                    ' ChildNodes throw, and the Catch below turns that into one "CopyFields KO"
                    ' row instead of ending the page.
                    Dim sXMLNode As XmlElement = PMSModule.GetRealXML(SmSession, "CopyFields")
                    For i As Integer = 0 To sXMLNode.ChildNodes.Count - 1
                        If sXMLNode.ChildNodes(i).Item("ClassName").InnerText = sMetaInfo.Name Then
                            For j = 0 To sXMLNode.ChildNodes(i).Item("fields").ChildNodes.Count - 1
                                If Not sMetaInfo.AttributeExists(sXMLNode.ChildNodes(i).Item("fields").ChildNodes.Item(j).InnerText) Then
                                    sChackString = sChackString & "<tr><td>" & sXMLNode.ChildNodes(i).Item("fields").ChildNodes.Item(j).InnerText & " </td><td>" & " KO" & vbTab & "</td><td>" & "</td></tr>"
                                Else
                                    sChackString = sChackString & "<tr><td>" & sXMLNode.ChildNodes(i).Item("fields").ChildNodes.Item(j).InnerText & " </td><td>" & " OK" & vbTab & "</td><td>" & "</td></tr>"
                                End If
                            Next
                        End If
                    Next
                Catch
                    sChackString = sChackString & "<tr><td>" & "CopyFields" & "</td><td>" & " KO" & vbTab & "</td><td>" & "</td></tr>"
                End Try

            End If

            'Schedule
            sMetaInfo = CType(SmSession.MetaInfo, SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmMetaInfo).SmClassByName("Schedule")
            ' The Schedule class is looked up by a literal name rather than through GetRealName.
            ' If it is absent, no row is written at all, while the other classes get a KO row in
            ' that case.
            If Not sMetaInfo Is Nothing Then
                ' Only this attribute name goes through GetRealName. The row label is the logical
                ' key.
                If Not sMetaInfo.AttributeExists(PMSModule.GetRealName(SmSession, "DivisionName")) Then
                    sChackString = sChackString & "<tr><td>" & " DivisionName " & "</td><td>" & " KO" & vbTab & "</td><td>" & "</td></tr>"
                Else
                    sChackString = sChackString & "<tr><td>" & " DivisionName " & "</td><td>" & " OK" & vbTab & "</td><td>" & "</td></tr>"
                End If
            End If

            'PMS_PRJ_REL
            sMetaInfo = CType(SmSession.MetaInfo, SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmMetaInfo).SmClassByName(PMSModule.GetRealName(SmSession, "PMS_PRJ_REL"))
            ' For the relation classes, only existence is checked; none of their attributes are
            ' examined.
            If sMetaInfo Is Nothing Then
                sChackString = sChackString & "<tr><td>" & " PMS_PRJ_REL " & "</td><td>" & " KO" & vbTab & "</td><td>" & "</td></tr>"
            Else
                sChackString = sChackString & "<tr><td>" & " PMS_PRJ_REL " & "</td><td>" & " OK" & vbTab & "</td><td>" & "</td></tr>"

            End If

            'USR_PRJ_REL
            sMetaInfo = CType(SmSession.MetaInfo, SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmMetaInfo).SmClassByName(PMSModule.GetRealName(SmSession, "USR_PRJ_REL"))
            If sMetaInfo Is Nothing Then
                sChackString = sChackString & "<tr><td>" & " USR_PRJ_REL " & "</td><td>" & " KO" & vbTab & "</td><td>" & "</td></tr>"
            Else
                sChackString = sChackString & "<tr><td>" & " USR_PRJ_REL " & "</td><td>" & " OK" & vbTab & "</td><td>" & "</td></tr>"

            End If

            'PMS_DOC_REL
            sMetaInfo = CType(SmSession.MetaInfo, SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmMetaInfo).SmClassByName(PMSModule.GetRealName(SmSession, "PMS_DOC_REL"))
            If sMetaInfo Is Nothing Then
                sChackString = sChackString & "<tr><td>" & " PMS_DOC_REL " & "</td><td>" & " KO" & vbTab & "</td><td>" & "</td></tr>"
            Else
                sChackString = sChackString & "<tr><td>" & " PMS_DOC_REL " & "</td><td>" & " OK" & vbTab & "</td><td>" & "</td></tr>"

            End If

            'DOC_PRJ_REL
            sMetaInfo = CType(SmSession.MetaInfo, SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmMetaInfo).SmClassByName(PMSModule.GetRealName(SmSession, "DOC_PRJ_REL"))
            If sMetaInfo Is Nothing Then
                sChackString = sChackString & "<tr><td>" & " DOC_PRJ_REL " & "</td><td>" & " KO" & vbTab & "</td><td>" & "</td></tr>"
            Else
                sChackString = sChackString & "<tr><td>" & " DOC_PRJ_REL " & "</td><td>" & " OK" & vbTab & "</td><td>" & "</td></tr>"

            End If


            'DOC_SEQUENCE
            If SmSession.ObjectStore.Sequences.ItemByName(PMSModule.GetRealName(SmSession, "DOC_SEQUENCE")) Is Nothing Then
                sChackString = sChackString & "<tr><td>" & " DOC_SEQUENCE " & "</td><td>" & " KO" & vbTab & "</td><td>" & "</td></tr>"
            Else
                sChackString = sChackString & "<tr><td>" & " DOC_SEQUENCE " & "</td><td>" & " OK" & vbTab & "</td><td>" & "</td></tr>"
            End If

            'PMS_SEQUENCE
            If SmSession.ObjectStore.Sequences.ItemByName(PMSModule.GetRealName(SmSession, "PMS_SEQUENCE")) Is Nothing Then
                sChackString = sChackString & "<tr><td>" & " PMS_SEQUENCE " & "</td><td>" & " KO" & vbTab & "</td><td>" & "</td></tr>"
            Else
                sChackString = sChackString & "<tr><td>" & " PMS_SEQUENCE " & "</td><td>" & " OK" & vbTab & "</td><td>" & "</td></tr>"
            End If

            'deliverables
            Dim sXMLNode2 As XmlElement = PMSModule.GetRealXML(SmSession, "deliverables")
            ' Each deliverable adds up to five rows: the target class, then its ID and Name
            ' attributes (checked only when the target class exists), then the link class and the
            ' tree class. For example, two entries whose target classes both exist produce ten
            ' rows.
            For i As Integer = 0 To sXMLNode2.ChildNodes.Count - 1
                ' Class and attribute names in this loop come straight from the XML text and do
                ' not pass through GetRealName. The row labels show those same texts.
                sMetaInfo = CType(SmSession.MetaInfo, SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmMetaInfo).SmClassByName(sXMLNode2.ChildNodes(i).Item("targetClassName").InnerText)
                If sMetaInfo Is Nothing Then
                    sChackString = sChackString & "<tr><td>" & sXMLNode2.ChildNodes(i).Item("targetClassName").InnerText & "  </td><td>" & " KO" & vbTab & "</td><td>" & "</td></tr>"
                Else
                    sChackString = sChackString & "<tr><td>" & sXMLNode2.ChildNodes(i).Item("targetClassName").InnerText & " </td><td>" & " OK" & vbTab & "</td><td>" & "</td></tr>"

                    If Not sMetaInfo.AttributeExists(sXMLNode2.ChildNodes(i).Item("ID").InnerText) Then
                        sChackString = sChackString & "<tr><td>" & sXMLNode2.ChildNodes(i).Item("ID").InnerText & " </td><td>" & " KO" & vbTab & "</td><td>" & "</td></tr>"
                    Else
                        sChackString = sChackString & "<tr><td>" & sXMLNode2.ChildNodes(i).Item("ID").InnerText & " </td><td>" & " OK" & vbTab & "</td><td>" & "</td></tr>"
                    End If
                    If Not sMetaInfo.AttributeExists(sXMLNode2.ChildNodes(i).Item("Name").InnerText) Then
                        sChackString = sChackString & "<tr><td>" & sXMLNode2.ChildNodes(i).Item("Name").InnerText & " </td><td>" & " KO" & vbTab & "</td><td>" & "</td></tr>"
                    Else
                        sChackString = sChackString & "<tr><td>" & sXMLNode2.ChildNodes(i).Item("Name").InnerText & " </td><td>" & " OK" & vbTab & "</td><td>" & "</td></tr>"
                    End If

                End If
                ' The link-class and tree-class checks run whether or not the target class was
                ' found, because each one replaces sMetaInfo with its own lookup.
                sMetaInfo = CType(SmSession.MetaInfo, SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmMetaInfo).SmClassByName(sXMLNode2.ChildNodes(i).Item("linkClassName").InnerText)
                If sMetaInfo Is Nothing Then
                    sChackString = sChackString & "<tr><td>" & sXMLNode2.ChildNodes(i).Item("linkClassName").InnerText & " </td><td>" & " KO" & vbTab & "</td><td>" & "</td></tr>"
                Else
                    sChackString = sChackString & "<tr><td>" & sXMLNode2.ChildNodes(i).Item("linkClassName").InnerText & " </td><td>" & " OK" & vbTab & "</td><td>" & "</td></tr>"
                End If

                sMetaInfo = CType(SmSession.MetaInfo, SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmMetaInfo).SmClassByName(sXMLNode2.ChildNodes(i).Item("TreeClassName").InnerText)
                If sMetaInfo Is Nothing Then
                    sChackString = sChackString & "<tr><td>" & sXMLNode2.ChildNodes(i).Item("TreeClassName").InnerText & " </td><td>" & " KO" & vbTab & "</td><td>" & "</td></tr>"
                Else
                    sChackString = sChackString & "<tr><td>" & sXMLNode2.ChildNodes(i).Item("TreeClassName").InnerText & " </td><td>" & " OK" & vbTab & "</td><td>" & "</td></tr>"
                End If

            Next

            ' This is the only place the collected rows reach the page. It runs only if every
            ' check above finished without an uncaught exception.
            Literal.Text = sChackString

        Catch ex As Exception
            SmShowAlert(Page, ex, False)
        End Try
    End Sub

    Private Sub Page_Unload(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Unload
    End Sub

End Class
