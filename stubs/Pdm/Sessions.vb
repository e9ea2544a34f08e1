' Stand-in for the PDM system's engine and sessions as a desktop host starts them (SmApplic): the
' engine, its one database (the PostgreSQL database of the appSettings "PdmConnection"), the sessions
' logged in, a session's services by ProgID, its language and its directory settings.
Imports Npgsql

Namespace SmarTeam.Std.Interop.SmarTeam.SmApplic

    ' The sessions logged in, by name; Item(i) is the i-th of them.
    Public Class SmSessions
        Inherits Dictionary(Of String, ISmSession)

        Default Public Overloads ReadOnly Property Item(ByVal Index As Integer) As ISmSession
            Get
                Return Values.ElementAt(Index)
            End Get
        End Property
    End Class

    Partial Public Class SmEngine
        Public UseMultiLanguage As Boolean
        Public ConfigurationName As String = ""

        ' The engine's settings file: the stand-in reads its connection from the host's appSettings,
        ' so only the file's name is kept, as the configuration name.
        Public Sub Init(ByVal IniFile As String)
            ConfigurationName = Path.GetFileNameWithoutExtension(IniFile)
        End Sub

        Public Function CreateSession(ByVal Name As String, ByVal Configuration As String) As ISmSession
            Return CreateSession(Name)
        End Function

        Public ReadOnly Property SessionsCount As Integer
            Get
                SyncLock Sessions
                    Return Sessions.Count
                End SyncLock
            End Get
        End Property

        Public ReadOnly Property Databases As List(Of SmDatabase)
            Get
                Return New List(Of SmDatabase) From {New SmDatabase}
            End Get
        End Property

        ' Ends the engine: its sessions are closed.
        Public Sub Terminate()
            SyncLock Sessions
                Sessions.Clear()
            End SyncLock
        End Sub
    End Class

    Partial Public Class SmDatabase
        ' The database's name and password, from the connection the host configures.
        Public ReadOnly Property [Alias] As String
            Get
                Return New NpgsqlConnectionStringBuilder(PdmDb.ConnectionString).Database
            End Get
        End Property

        Public ReadOnly Property Password As String
            Get
                Return New NpgsqlConnectionStringBuilder(PdmDb.ConnectionString).Password
            End Get
        End Property
    End Class

    Partial Public Class ISmUserMetaInfo
        Public UserPassword As String = ""
    End Class

    ' Directory settings by key ("$Local\Directory Structure\USER_DIR", ...); a directory key that was
    ' not set is a folder of that name under the home folder, made when it is read.
    Partial Public Class SmConfig
        Private ReadOnly Values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Public Property Value(ByVal Key As String) As String
            Get
                If Values.ContainsKey(Key) Then Return Values(Key)
                If Not Key.Contains("\Directory Structure\") Then Return ""
                Dim Dir As String = Path.Combine(HomeDirectory, "pdm-" & Key.Substring(Key.LastIndexOf("\") + 1).ToLower())
                Directory.CreateDirectory(Dir)
                Return Dir
            End Get
            Set(ByVal v As String)
                Values(Key) = v
            End Set
        End Property

        ' The value of a key that must have one.
        Public Function ReadExistingValueAsString(ByVal Key As String) As String
            Dim v As String = Value(Key)
            If v = "" Then Throw New KeyNotFoundException("No setting " & Key)
            Return v
        End Function
    End Class

    Partial Public Class ISmSession
        ' The stand-in has one language: English, the language of the texts the parts carry.
        Public ReadOnly DefaultLanguage As String = "EN"

        ' Checks that the engine's database can be reached under its name.
        Public Sub OpenDatabaseConnection(ByVal DatabaseAlias As String, ByVal Password As String, Optional ByVal Exclusive As Boolean = False)
            If String.Compare(DatabaseAlias, New SmDatabase().Alias, True) <> 0 Then Throw New ArgumentException("No database " & DatabaseAlias)
            PdmDb.Connect().Dispose()
        End Sub

        ' Logs the session out: the engine no longer holds it.
        Public Sub Close()
            SyncLock SmEngine.Sessions
                If SmEngine.Sessions.ContainsKey(SessionName) AndAlso SmEngine.Sessions(SessionName) Is Me Then SmEngine.Sessions.Remove(SessionName)
            End SyncLock
        End Sub

        ' The session's services by ProgID: those of Services and the desktop's.
        Public Function GetService(ByVal ProgId As String) As Object
            Select Case ProgId
                Case "SmGUISrv.SmGUIServices"
                    Return New SmGUISrv.SmGUIServices(Me)
                Case "SmGUISrv.SmCommonGUI"
                    Return New SmGUISrv.SmCommonGUI(Me)
                Case "SmIntegrationTool.SmIntegrationStore"
                    Return New SmIntegrationTools.SmIntegrationStore(Me)
                Case "SmCad.SmCADInterface"
                    Return New SmCad.SmCADInterface(Me)
            End Select
            Return Services(ProgId)
        End Function

        Public Function NewVariantList() As ISmVariantList
            Return New ISmVariantList
        End Function

        Public Function NewSmStrings() As SmStrings
            Return New SmStrings
        End Function
    End Class

    ' Values by index, as message parameters are handed over.
    Public Class ISmVariantList
        Private ReadOnly Items As New Dictionary(Of Integer, Object)

        Public Property Value(ByVal Index As Integer) As Object
            Get
                If Items.ContainsKey(Index) Then Return Items(Index)
                Return Nothing
            End Get
            Set(ByVal v As Object)
                Items(Index) = v
            End Set
        End Property
    End Class

    Public Class SmStrings
        Inherits List(Of String)
    End Class

End Namespace
