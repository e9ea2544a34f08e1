' Stand-in for the PDM system's operations and life cycle (SmApplic) and its session utilities
' (SmUtil): the user signed in may do every operation, and is an administrator when a member of the
' administrators' group (group 1 of user_group, 004_PMS/db/01_pms.sql); check-in puts the object's
' file into the vault and the object in state Checked In, approval puts it in state Released (the
' STATE lookup of stubs/Pdm/db/01_pdm.sql).
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList

Namespace SmarTeam.Std.Interop.SmarTeam.SmApplic

    Public Class ISmOperation
        Public ReadOnly Name As String

        Friend Sub New(ByVal Name As String)
            Me.Name = Name
        End Sub
    End Class

    Public Class ISmOperations
        Public Function ItemByName(ByVal Name As String) As ISmOperation
            Return New ISmOperation(Name.ToUpper())
        End Function
    End Class

    Partial Public Class ISmMetaInfo
        Public Function OperationsForClass(ByVal ClassId As Short, Optional ByVal All As Boolean = True) As ISmOperations
            Return New ISmOperations
        End Function
    End Class

    Partial Public Class ISmUserMetaInfo
        ' The user's object id.
        Public ReadOnly Property UserId As Integer
            Get
                Return User.ObjectId
            End Get
        End Property

        ' The user is a member of the administrators' group, group 1.
        Public ReadOnly Property UserAdmin As Boolean
            Get
                Return PdmDb.Scalar("select 1 from user_group where usr_object_id = @p0 and grp_object_id = 1", UserId) IsNot Nothing
            End Get
        End Property

        Public Function OperationAllowedForObject(ByVal Obj As ISmObject, ByVal OperationId As Integer, Optional ByVal ShowMessage As Boolean = False) As Boolean
            Return True
        End Function
    End Class

    Partial Public Class ISmBehavior
        Public CheckAuthorization As Boolean = True
        Public CheckLinksOnDelete As CheckLinksOnDeleteEnum
    End Class

    Partial Public Class ISmObject
        ' The vault: one folder for every object's file.
        Friend Shared ReadOnly Property Vault As String
            Get
                Dim Dir As String = Path.Combine(Path.GetTempPath(), "pdm-vault")
                Directory.CreateDirectory(Dir)
                Return Dir
            End Get
        End Property

        ' The object's file type: the id in its FILE_TYPE attribute.
        Public Function RetrieveFileType() As Integer
            Return CInt(Data.Value("FILE_TYPE"))
        End Function

        ' Copies the object's file from the vault into Dir.
        Public Sub CopyFileFromVault(ByVal FileName As String, ByVal Dir As String)
            File.Copy(Path.Combine(Vault, Path.GetFileName(FileName)), Path.Combine(Dir.Replace("\", "/"), Path.GetFileName(FileName)), True)
        End Sub

        Friend Sub SetState(ByVal StateName As String)
            Data.Value("STATE") = CInt(PdmDb.Scalar("select object_id from state where tdm_name = @p0", StateName))
            UpdateEx()
        End Sub
    End Class

End Namespace

Namespace SmarTeam.Std.Interop.SmarTeam.SmUtil

    Public Class SmSessionUtil
        Inherits ISmSessionUtil

        Friend Sub New(ByVal Session As ISmSession)
            MyBase.New(Session)
        End Sub
    End Class

    Partial Public Class ISmSessionUtil
        Protected ReadOnly Session As ISmSession

        Friend Sub New(ByVal Session As ISmSession)
            Me.Session = Session
        End Sub

        ' Check-in from New or Checked Out; approval from Checked In.
        Public Function OperationAllowedOnObject(ByVal Obj As ISmObject, ByVal Operation As ISmOperation, Optional ByVal ShowMessage As Boolean = False) As Boolean
            Dim State As String = Obj.RetrieveDisplayValue("STATE")
            Select Case Operation.Name
                Case "CHECKIN"
                    Return State = "" Or State = "New" Or State = "Checked Out"
                Case "APPROVE"
                    Return State = "Checked In"
            End Select
            Return False
        End Function

        ' Puts DIRECTORY\FILE_NAME into the vault, when the object has a file, and the object in state
        ' Checked In.
        Public Sub CheckIn(ByVal Obj As ISmObject, Optional ByVal Record As SmRecord = Nothing, Optional ByVal InvokeScripts As Boolean = True)
            If Obj.Data.Value("DIRECTORY") IsNot Nothing AndAlso Not TypeOf Obj.Data.Value("DIRECTORY") Is DBNull AndAlso
               Obj.Data.Value("FILE_NAME") IsNot Nothing AndAlso Not TypeOf Obj.Data.Value("FILE_NAME") Is DBNull Then
                Dim Source As String = Path.Combine(CStr(Obj.Data.Value("DIRECTORY")).Replace("\", "/"), CStr(Obj.Data.Value("FILE_NAME")))
                If File.Exists(Source) Then File.Copy(Source, Path.Combine(ISmObject.Vault, Path.GetFileName(Source)), True)
            End If
            Obj.SetState("Checked In")
        End Sub

        Public Sub Approve(ByVal Obj As ISmObject, Optional ByVal Record As SmRecord = Nothing, Optional ByVal InvokeScripts As Boolean = True)
            Obj.SetState("Released")
        End Sub
    End Class

End Namespace
