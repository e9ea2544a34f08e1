' The meta values of the converted files (the CAD integration's properties of the group "Composer":
' PartNumber TDM_ID, Description TDM_DESCRIPTION, Revision REVISION) and the file names the jobs make
' from a document's CAD file name.
Public Class MetaTests
    Implements IDisposable

    Private ReadOnly T As New Sdc

    Public Sub Dispose() Implements IDisposable.Dispose
        T.Dispose()
    End Sub

    Private Shared Function Meta(ByVal File As String, ByVal Name As String) As String
        Dim Doc As New XmlDocument
        Doc.Load(File)
        Dim Value As XmlElement = CType(Doc.GetElementsByTagName("Meta." & Name)(0), XmlElement)
        Return Value.GetAttribute("Value") & "|" & Value.GetAttribute("ClassId") & "." & Value.GetAttribute("ObjectId") & "." & Value.GetAttribute("Attribute")
    End Function

    ' Each value is written with the class, object and attribute it comes from; a property the file
    ' lacks gets its description and value added.
    <Fact>
    Public Sub ChangeXMLDocumentWritesTheMappedAttributesIntoTheSharedFile()
        Dim SharedFile As String = Path.Combine(Sdc.BinDir, "ComposerFiles", "Impeller_CATPart.smgXml")
        Using Sdc.KeptShared("Impeller_CATPart.smgXml")
            Dim Doc As New XmlDocument
            Doc.Load(SharedFile)
            For Each Revision As XmlNode In Doc.SelectNodes("//Meta[@Name='Meta.Revision'] | //Meta.Revision")
                Revision.ParentNode.RemoveChild(Revision)
            Next
            Doc.Save(SharedFile)

            Assert.True(T.Smart.ChangeXMLDocument(T.Obj(9004), "CATIA"))
            Assert.Equal("PRT-0002|501.9004.TDM_ID", Meta(SharedFile, "PartNumber"))
            Assert.Equal("Impeller|501.9004.TDM_DESCRIPTION", Meta(SharedFile, "Description"))
            Assert.Equal("A|501.9004.REVISION", Meta(SharedFile, "Revision"))
            Doc.Load(SharedFile)
            Assert.Equal("Revision", CType(Doc.SelectSingleNode("//Meta[@Name='Meta.Revision']"), XmlElement).GetAttribute("DefaultLabel"))
        End Using
    End Sub

    ' A project's file takes the values again from the objects its values name (the viewer's side,
    ' connected).
    <Fact>
    Public Sub UpdateFileWithMetaReadsTheValuesFromTheObjectsTheyName()
        T.Smart.Connect("admin")
        T.AddProject()
        Dim ProjectFile As String = Path.Combine(T.Work, T.Answers.ProjectId, "Housing_CATPart.smgXml")
        Sql("update sdc_documents set tdm_description = 'Housing, cast iron' where object_id = 9003")
        Try
            Assert.True(T.Smart.UpdateFileWithMeta(ProjectFile))
        Finally
            Sql("update sdc_documents set tdm_description = 'Pump housing' where object_id = 9003")
        End Try
        Assert.Equal("Housing, cast iron|501.9003.TDM_DESCRIPTION", Meta(ProjectFile, "Description"))
        Assert.Equal("PRT-0001|501.9003.TDM_ID", Meta(ProjectFile, "PartNumber"))
    End Sub

    ' Version copies are named <class>.<object>.<name>_<extension> in the shared folder; a document
    ' without a converted file gives False.
    <Fact>
    Public Sub CopyVersionFilesNamesTheCopiesByClassAndObject()
        Dim Folder As String = Path.Combine(Sdc.BinDir, "ComposerFiles")
        Try
            Assert.True(T.Smart.CopyVersionFiles(T.Obj(9003), "CATIA"))
            Assert.Equal(File.ReadAllText(Path.Combine(Folder, "Housing_CATPart.smgXml")), File.ReadAllText(Path.Combine(Folder, "501.9003.Housing_CATPart.smgXml")))
            Assert.True(File.Exists(Path.Combine(Folder, "501.9003.Housing_CATPart.smgGeom")))
        Finally
            For Each Copy As String In Directory.GetFiles(Folder, "501.*")
                File.Delete(Copy)
            Next
        End Try
        Sql("update sdc_documents set cad_ref_file_name = 'Pump.CATProduct' where object_id = 9002")
        Try
            Assert.False(T.Smart.CopyVersionFiles(T.Obj(9002), "CATIA"))
        Finally
            Sql("update sdc_documents set cad_ref_file_name = 'Pump_asm.CATProduct' where object_id = 9002")
        End Try
    End Sub

End Class
