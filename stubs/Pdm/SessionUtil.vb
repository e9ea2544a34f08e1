' Stand-in for more of the PDM system's session utilities (SmUtil): check-out copies the object's
' file from the vault into its DIRECTORY and puts the object in state Checked Out; view copies and
' copies with permissions take an object's file from the vault (the folder of Operations.vb).
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList

Namespace SmarTeam.Std.Interop.SmarTeam.SmApplic
    ' How a copy from the vault may be used: public read/write is a writable copy.
    Public Enum FileModeEnum
        fmePublicRW
    End Enum
End Namespace

Namespace SmarTeam.Std.Interop.SmarTeam.SmUtil

    Partial Public Class ISmSessionUtil
        Public Sub CheckOut(ByVal Obj As ISmObject, Optional ByVal Record As SmRecord = Nothing, Optional ByVal InvokeScripts As Boolean = True)
            Dim Dir As String = Obj.Data.ValueAsString("DIRECTORY")
            Dim Name As String = Obj.Data.ValueAsString("FILE_NAME")
            If Dir <> "" AndAlso Name <> "" Then
                Directory.CreateDirectory(Dir.Replace("\", "/"))
                Obj.CopyFileFromVault(Name, Dir)
            End If
            Obj.SetState("Checked Out")
        End Sub

        ' A read-only copy of the object's file in Dir, to view it.
        Public Sub CopyViewFile(ByVal ClassId As Short, ByVal ObjectId As Integer, ByVal Dir As String)
            Dim Obj As ISmObject = Session.ObjectStore.RetrieveObject(ClassId, ObjectId)
            Dim Name As String = Obj.Data.ValueAsString("FILE_NAME")
            Obj.CopyFileFromVault(Name, Dir)
            File.SetAttributes(Path.Combine(Dir.Replace("\", "/"), Path.GetFileName(Name)), FileAttributes.ReadOnly)
        End Sub

        ' Copies the object's file from the vault into Dir under the name FileName.
        Public Sub CopyObjectFileFromVaultPermission(ByVal Obj As ISmObject, ByVal FileName As String, ByVal Dir As String, ByVal Mode As FileModeEnum)
            Dim Target As String = Path.Combine(Dir.Replace("\", "/"), Path.GetFileName(FileName.Replace("\", "/")))
            File.Copy(Path.Combine(ISmObject.Vault, Path.GetFileName(Obj.Data.ValueAsString("FILE_NAME"))), Target, True)
            If Mode = FileModeEnum.fmePublicRW Then File.SetAttributes(Target, FileAttributes.Normal)
        End Sub
    End Class

    ' Only created by the callers.
    Public Class SmMiscUtil
    End Class

End Namespace
