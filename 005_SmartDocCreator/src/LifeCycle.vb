' Manages the document lifecycle for files kept as zip archives under their own vault name. It
' extracts them into a working folder on checkout and repacks that folder into the vault file on
' check-in or release. It can also export a document to SMG through a running or started Composer.
' The constructor loads the first selected record into Obj, and CheckIn, Release, CheckOut and
' CopyFile all work on that object. Packing and unpacking use either the Windows shell, with a
' confirmation dialog, or the program named in COMPOSERZIP, run through ZipProc.
Option Explicit On

Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmGUISrv
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList
Imports SmarTeam.Std.Interop.SmarTeam.SmUtil
Imports Shell32

Public Class LifeCycle

    Private Const attrCadIdentifier = "TDM_ID"
    Private Const attrClass = "CLASS_ID"
    Private Const attrDirectory = "DIRECTORY"
    Private Const attrFileName = "FILE_NAME"
    Private Const attrFileType = "FILE_TYPE"
    Private Const attrRefFileName = "CAD_REF_FILE_NAME"
    ''' <summary>
    ''' Shared by DoZipJob and UnZip; each run overwrites StartInfo.Arguments and blocks in
    ''' WaitForExit, so runs never overlap.
    ''' </summary>
    Friend WithEvents ZipProc As New System.Diagnostics.Process
    Friend WithEvents ComposerProc As New System.Diagnostics.Process

    ' State
    Const CNEW As Short = 0
    ''' <summary>
    ''' STATE values compared in Release; CCHECKOUT and CNEW send a release through the repacking
    ''' path.
    ''' </summary>
    Const CCHECKIN As Short = 1
    Const CRELEASED As Short = 3
    Const COBSOLETE As Short = 4
    Const CCHECKOUT As Short = 2
    Private Settings As Settings
    Private Session As SmSession
    Private util As SmSessionUtil
    ''' <summary>
    ''' Shell instance used only by the built-in packing path of DoZipJob.
    ''' </summary>
    Dim shell As New Shell32.Shell()

    ''' <summary>
    ''' Object of the first selected record; stays Nothing when the constructor gets no record list,
    ''' and the lifecycle methods then fail on first use.
    ''' </summary>
    Private Obj As ISmObject

    ''' <summary>
    ''' Retrieve loads the full attribute set, so later reads of FILE_NAME and DIRECTORY through
    ''' Obj.Data see stored values.
    ''' </summary>
    Sub New(ByVal Ses As SmSession, ByRef Firstrec As ISmRecordList)
        Session = Ses
        If ((Firstrec Is Nothing) = False) Then
            Obj = Session.ObjectStore.ObjectFromData(Firstrec.GetRecord(0))
            Obj.Retrieve()
        End If
        Settings = New Settings
        Settings.Load(Session)
        util = Session.GetService("SmUtil.SmSessionUtil")
    End Sub

    ''' <summary>
    ''' Leaves Session, Settings, util and Obj unset, so only members that touch none of them can be
    ''' called on such an instance.
    ''' </summary>
    Sub New()

    End Sub

    ''' <summary>
    ''' Opens the file in Composer and saves it beside itself with an SMG extension, e.g.
    ''' C:\Work\part.3dxml becomes C:\Work\part.SMG. Always returns True; errors while opening or
    ''' saving are shown in a message box.
    ''' </summary>
    Private Function SaveSmgFile(ByVal Filename As String) As Boolean
        Dim ComposerApp, ComposerCom
        Dim StartedService As Boolean
        Dim doc
        Dim ex As Exception
        Try
            ComposerApp = GetObject(, "3DVIAComposer.Application")
            ' True here means a Composer instance was already running, so the code below quits
            ' Composer only when it started it itself.
            StartedService = True
        Catch ex
        End Try
        ComposerCom = CreateObject("RunComposerCommand.Command")
        If ComposerApp Is Nothing Then
            Dim Pool As New FunctionPool
            ' The Composer executable comes from the application tool registered as "Composer
            ' Project" for the file-type class in Settings.
            Dim ComposerExe As String = Pool.GetApplicationTool(Session, Settings.FileTypeClass.ClassId, "Composer Project").CommandLine
            ComposerCom.startcomposer(ComposerExe)
            ComposerApp = GetObject(, "3DVIAComposer.Application")
        End If
        If ComposerApp Is Nothing = False Then
            Try
                ComposerApp.open(Filename)
                doc = ComposerApp.getactivedocument

                Filename = System.IO.Path.ChangeExtension(Filename, "SMG")
                'Save document as V5 document, 100% level of detail
                ComposerCom.saveas(doc, "100", Filename, False)
                'Close document

                doc.close(Filename)
                If StartedService = False Then
                    ComposerApp.quit()
                End If
            Catch ex
                MsgBox(ex.Message)
            End Try
        End If
        Try
            ' Repeated outside the inner Try so an instance this method started is also quit when
            ' opening or saving threw.
            If StartedService = False Then ComposerApp.quit()
        Catch ex
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Works on a clone of the given record's object, so Obj and the selection are left unchanged.
    ''' </summary>
    Function SaveSmg(ByVal firstrec As SmRecordList) As Boolean
        Dim File As String
        Dim Obj As ISmObject
        Obj = Session.ObjectStore.ObjectFromData(firstrec.GetRecord(0)).Clone
        Obj.Retrieve()
        File = System.IO.Path.Combine(Obj.Value(attrDirectory), Obj.Value(attrFileName))
        Return SaveSmgFile(File)
    End Function

    ''' <summary>
    ''' Example: DIRECTORY C:\Work and FILE_NAME part.3dxml give the folder C:\Work\part and the
    ''' archive C:\Work\part.zip. After zipping, part.3dxml is renamed part.3dxml.bak and part.zip
    ''' takes the name part.3dxml before util.CheckIn runs.
    ''' </summary>
    Public Function CheckIn(ByVal secondrec As ISmRecordList) As Boolean
        Dim FullFileName As String
        Dim FileName As String = Obj.Data.ValueAsString(attrFileName)
        Dim Directory As String = Obj.Data.ValueAsString(attrDirectory)
        FullFileName = System.IO.Path.Combine(Directory, System.IO.Path.ChangeExtension(FileName, Nothing))

        Dim ZipFile As String = FullFileName & ".zip"

        ' Stops before any file is renamed, so a failed pack leaves the working files as they
        ' were.
        If DoZipJob(FullFileName, ZipFile, FileName, Directory) = False Then Return False
        '*** SmarTeam get's automatically CheckedOut when the file is opened
        System.IO.File.Move(System.IO.Path.Combine(Directory, FileName), System.IO.Path.Combine(Directory, FileName) & ".bak")
        Dim NewFullName As String = (System.IO.Path.Combine(Directory, FileName))
        ' Same path as ZipFile above, rebuilt from FILE_NAME.
        Dim ZipFileName As String = System.IO.Path.Combine(Directory, System.IO.Path.ChangeExtension(FileName, ".zip"))
        System.IO.File.Move(ZipFileName, NewFullName)
        Try
            util.CheckIn(Obj, secondrec.GetRecord(0))
        Catch ex As Exception
            ' Rollback: drops the new archive and restores the .bak copy under the original name.
            System.IO.File.Delete(NewFullName)
            System.IO.File.Move(NewFullName & ".bak", NewFullName)
            MsgBox("Checkin Failed")
            Return False
        End Try
        ' The .bak is removed only after a successful check-in, so it stays available for the
        ' rollback above.
        System.IO.File.Delete(NewFullName & ".bak")
        Try
            System.IO.File.Delete(System.IO.Path.Combine(Directory, System.IO.Path.ChangeExtension(FileName, ".smg")))
        Catch
        End Try
        Try
            ' FileName now holds the extracted folder, e.g. C:\Work\part. Kill removes only its
            ' top-level files, and Directory.Delete fails while subfolders remain; the error is
            ' ignored.
            FileName = Directory & "\" & System.IO.Path.GetFileNameWithoutExtension(System.IO.Path.GetFileName(FileName))
            Kill(FileName & "\" & "*.*")
            System.IO.Directory.Delete(FileName)
        Catch ex As Exception
        End Try
        Dim Pool As New FunctionPool
        Pool.RefreshActiveSmarteamWindow(Obj, RefreshActionEnum.raActivateDocument)
        Return True
    End Function

    ''' <summary>
    ''' base is the folder of extracted files, zipfile the archive to create, and Filename with
    ''' fDirectory the document file. Returns False only when the external program fails or returns
    ''' a non-zero exit code; the shell path always returns True.
    ''' </summary>
    Private Function DoZipJob(ByVal [base] As String, ByVal zipfile As String, ByVal Filename As String, ByVal fDirectory As String) As Boolean
        Dim Zip As String = My.Application.GetEnvironmentVariable("COMPOSERZIP")
        If Zip = "" Then
            ' The shell path adds to a copy of the template archive rather than creating a new
            ' one.
            System.IO.File.Copy(Settings.ComposerTemplatePrefix & ".zip", zipfile)
            Dim zipfiles As Folder = shell.NameSpace(zipfile)

            zipfiles.CopyHere(System.IO.Path.Combine(fDirectory, Filename))
            zipfiles.CopyHere([base])
            ' CopyHere returns before copying ends, so the dialog holds the caller until the user
            ' confirms the archive is complete.
            MsgBox("Confirm if ZIPPING has finished", MsgBoxStyle.Exclamation, "3DSmartDocCreator")
        Else
            '*** if a ZIP program is specified then don't use ShellForm.Shell
            '*** it is important that all the generated files are in directory with only one 
            '*** level with the same name as the zip example xxxx.3dxml in directory xxxx and all subdirectories below.
            '*** if there is already a Directory with this name then 
            Dim pool As New FunctionPool
            Dim TempDir As String = pool.GetWorkDir(Session) & "\Temp"
            ' Directory.Move cannot cross volumes, so a work folder on another drive root is
            ' replaced by a Temp folder beside the document.
            If TempDir = "" Then TempDir = fDirectory & "\Temp" Else _
                If System.IO.Path.GetPathRoot(TempDir) = System.IO.Path.GetPathRoot(fDirectory) = False Then TempDir = fDirectory & "\Temp"
            Try
                MkDir(TempDir)
            Catch ex As Exception
            End Try
            ' The folder keeps its name inside TempDir, so the recursive second run stores it as
            ' one top-level folder, matching the layout UnZip expects.
            System.IO.Directory.Move([base], System.IO.Path.Combine(TempDir, System.IO.Path.ChangeExtension(Filename, Nothing)))
            Dim program As String = Zip
            ZipProc.StartInfo.FileName = program
            ZipProc.StartInfo.Arguments = " /a """ & zipfile & """ """ & System.IO.Path.Combine(fDirectory, Filename) & """"
            Try
                ZipProc.Start()
                ZipProc.WaitForExit()
                ' First run adds the document file; second run adds everything under TempDir.
                ' Either non-zero exit ends the job with False.
                If ZipProc.ExitCode <> 0 Then Return False
                ZipProc.StartInfo.Arguments = " /m /r /p """ & zipfile & """ """ & TempDir & "\*.*"""
                ZipProc.Start()
                ZipProc.WaitForExit()
                If ZipProc.ExitCode <> 0 Then Return False
            Catch ex As Exception
                Return False
            End Try
            Try
                ' Non-recursive deletes succeed only if the second run left the folders empty;
                ' failures are ignored.
                System.IO.Directory.Delete(System.IO.Path.Combine(TempDir, System.IO.Path.ChangeExtension(Filename, Nothing)))
                System.IO.Directory.Delete(TempDir)
            Catch ex As Exception
            End Try
        End If
        Return True
    End Function


    ''' <summary>
    ''' Any STATE other than CCHECKOUT or CNEW, such as CCHECKIN, is approved directly without
    ''' repacking.
    ''' </summary>
    Function Release(ByVal secondrec As ISmRecordList) As Boolean
        'Can be called in State CNew and CCHECKIN
        If Obj.Value("STATE") = CCHECKOUT Or Obj.Value("STATE") = CNEW Then
            Return ReleaseFromCheckedOut(secondrec)
        End If
        Return ReleaseFromCheckedIn(secondrec)
    End Function

    ''' <summary>
    ''' The vault file is already an archive here, so only the approval and window refresh happen;
    ''' any error yields False.
    ''' </summary>
    Private Function ReleaseFromCheckedIn(ByVal secondrec As ISmRecordList) As Boolean
        Try
            util.Approve(Obj, secondrec.GetRecord(0))
            Dim Pool As New FunctionPool
            Pool.RefreshActiveSmarteamWindow(Obj, RefreshActionEnum.raActivateDocument)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Same pack, swap, rollback and cleanup sequence as CheckIn, ending in util.Approve instead of
    ''' util.CheckIn.
    ''' </summary>
    Private Function ReleaseFromCheckedOut(ByVal secondrec As ISmRecordList) As Boolean
        Dim FullFileName As String
        Dim FileName As String = Obj.Data.ValueAsString(attrFileName)
        Dim Directory As String = Obj.Data.ValueAsString(attrDirectory)
        FullFileName = System.IO.Path.Combine(Directory, System.IO.Path.ChangeExtension(FileName, Nothing))
        Dim ZipFile As String = FullFileName & ".zip"

        ' Nothing converts to False for the Boolean result.
        If DoZipJob(FullFileName, ZipFile, FileName, Directory) = False Then Return Nothing
        System.IO.File.Move(System.IO.Path.Combine(Directory, FileName), System.IO.Path.Combine(Directory, FileName) & ".bak")
        Dim NewFullName As String = (System.IO.Path.Combine(Directory, FileName))
        Dim ZipFileName As String = System.IO.Path.Combine(Directory, System.IO.Path.ChangeExtension(FileName, ".zip"))
        System.IO.File.Move(ZipFileName, NewFullName)
        Try
            util.Approve(Obj, secondrec.GetRecord(0))
        Catch ex As Exception
            System.IO.File.Delete(NewFullName)
            System.IO.File.Move(NewFullName & ".bak", NewFullName)
            MsgBox("Release Failed")
            Return False
        End Try
        System.IO.File.Delete(NewFullName & ".bak")
        Try
            System.IO.File.Delete(System.IO.Path.Combine(Directory, System.IO.Path.ChangeExtension(FileName, ".smg")))
        Catch
        End Try
        Try
            FileName = Directory & "\" & System.IO.Path.GetFileNameWithoutExtension(System.IO.Path.GetFileName(FileName))
            Kill(FileName & "\" & "*.*")
            System.IO.Directory.Delete(FileName)
        Catch ex As Exception
        End Try
        Dim Pool As New FunctionPool
        Pool.RefreshActiveSmarteamWindow(Obj, RefreshActionEnum.raActivateDocument)
        Return True
    End Function

    ''' <summary>
    ''' The vault file is renamed to .zip so the shell or external program treats it as an archive,
    ''' extracted into its own directory, then deleted. Always returns True.
    ''' </summary>
    Function CheckOut() As Boolean
        Dim Directory As String
        Dim FileName As String = Obj.Data.ValueAsString(attrFileName)
        Dim VaultFileName As String = FileName
        Directory = Obj.Data.ValueAsString(attrDirectory)
        FileName = System.IO.Path.ChangeExtension(FileName, ".zip")
        ' FileName is now absolute, so the Combine calls below return it unchanged.
        FileName = System.IO.Path.Combine(Directory, FileName)
        System.IO.File.Move(System.IO.Path.Combine(Directory, VaultFileName), System.IO.Path.Combine(Directory, FileName))
        UnZip(FileName, Directory)
        System.IO.File.Delete(System.IO.Path.Combine(Directory, FileName))
        Return True
    End Function

    ''' <summary>
    ''' Like CheckOut, but reads FILE_NAME and DIRECTORY from the last revision of the object given
    ''' by class and object id, not from Obj.
    ''' </summary>
    Function CopyFromVaultToLocal(ByVal ClassId As Integer, ByVal Objectid As Long) As Boolean
        Dim Directory As String
        Dim FileName As String
        Dim VaultObj As ISmObject
        Dim FileNameWithoutDir As String

        Dim Objekt As ISmObject = Session.ObjectStore.RetrieveObject(ClassId, Objectid)
        VaultObj = Objekt.RetrieveLastRevisionObject
        VaultObj.Retrieve()
        FileName = VaultObj.Data.ValueAsString(attrFileName)
        FileNameWithoutDir = FileName
        Directory = VaultObj.Data.ValueAsString(attrDirectory)
        FileName = System.IO.Path.ChangeExtension(FileName, ".zip")
        FileName = System.IO.Path.Combine(Directory, FileName)
        System.IO.File.Move(System.IO.Path.Combine(Directory, FileNameWithoutDir), System.IO.Path.Combine(Directory, FileName))
        UnZip(FileName, Directory)
        System.IO.File.Delete(System.IO.Path.Combine(Directory, FileName))
        Return True
    End Function

    Function CopyFile(ByVal Secondrec As ISmRecordList) As Boolean
        ' The vault file is copied under a .zip name first, because the shell opens archives only
        ' by that extension. The result of UnZip is returned.
        Dim TempZip As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), System.IO.Path.ChangeExtension(Obj.Data.ValueAsString(attrFileName), ".zip"))
        System.IO.File.Copy(GetPath(Obj.Data), TempZip, True)
        ' The destination is the DIRECTORY value in row 0 of the second record list.
        CopyFile = UnZip(TempZip, Secondrec.ValueAsString(attrDirectory, 0))
        System.IO.File.Delete(TempZip)
    End Function


    ''' <summary>
    ''' Always returns True; failures of the external program are only reported in a message box.
    ''' </summary>
    Function UnZip(ByVal ZipFile As String, ByVal Destination As String) As Boolean
        Dim Zip As String
        Try
            ' An unset COMPOSERZIP gives an empty string, which selects the shell path.
            Zip = My.Application.GetEnvironmentVariable("COMPOSERZIP")
        Catch ex As Exception
            Zip = ""
        End Try
        If Zip = "" Then
            Dim shellfrom As New Shell32.Shell()
            Dim SourceDir As Shell32.Folder = shellfrom.NameSpace(Destination)
            Dim DestinationDir As Shell32.Folder = shellfrom.NameSpace(ZipFile)
            Dim Item As Shell32.FolderItem
            ' Every top-level item of the archive is copied into Destination, so the archive's
            ' folders appear directly under it.
            For Each Item In DestinationDir.Items
                SourceDir.CopyHere(Item)
            Next Item
            ' Shell CopyHere returns before the copy ends, so this dialog holds the caller until
            ' the user confirms. The caller then deletes the archive.
            MsgBox("Confirm if UNZIPPING has finished", MsgBoxStyle.Exclamation, "3DSmartDocCreator")
        Else
            '*** if a ZIP program is specified then don't use ShellForm.Shell
            '*** it is important that all the generated files are in directory with only one 
            '*** level with the same name as the zip example xxxx.3dxml in directory xxxx and all subdirectories below.
            Dim TempDir As String = System.IO.Path.ChangeExtension(ZipFile, Nothing)
            Try
                MkDir(TempDir)
            Catch ex As Exception
            End Try
            ' The match ignores case and leaves the rest of the path as it is. If the configured
            ' name does not contain IZARCC.EXE, the same program is used for extraction.
            Dim ComposerZIP As String = Replace(Zip, "IZARCC.EXE", "IZARCE.EXE", , , CompareMethod.Text)
            Dim program As String = ComposerZIP
            ZipProc.StartInfo.FileName = program
            ' Extracts into Destination, not into TempDir.
            ZipProc.StartInfo.Arguments = " /e /d /o """ & ZipFile & """ /p""" & Destination & """"
            Try
                ZipProc.Start()
                ZipProc.WaitForExit()
            Catch ex As Exception
                MsgBox("Zipping not done trough:" & ex.Message)
            End Try
        End If
        Return True
    End Function

    ''' <summary>
    ''' Full path of a record's file, from its DIRECTORY and FILE_NAME values.
    ''' </summary>
    Private Function GetPath(ByVal record As ISmRecord) As String
        Return System.IO.Path.Combine(record.ValueAsString(attrDirectory), record.ValueAsString(attrFileName))
    End Function


End Class
