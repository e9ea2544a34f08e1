''' <summary>
''' PMSClass is a stateless instance wrapper over PMSModule. Each method passes its arguments
''' unchanged to the PMSModule routine of the same name and hands back that routine's result. This
''' lets callers that need an object reach the module's session, configuration, licensing-role, date
''' and workflow helpers. Nothing is stored between calls, so calls can come in any order.
''' </summary>
Public Class PMSClass

    Public Function GetUserRole(ByVal Code As UserRole) As String
        ' The result is set by assigning to the function name instead of using Return. The effect
        ' is the same: the value from PMSModule.GetUserRole comes back when the function ends.
        GetUserRole = PMSModule.GetUserRole(Code)
    End Function

    Public Function GetClassName(ByVal SmSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSession, ByVal ClassCode As Classes) As String
        Return PMSModule.GetClassName(SmSession, ClassCode)
    End Function

    Public Function GetRealName(ByVal SmSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSession, ByVal Key As String) As String
        Return PMSModule.GetRealName(SmSession, Key)
    End Function

    ''' <summary>
    ''' The session is taken ByRef here and passed straight on to PMSModule.ReadConfig.
    ''' </summary>
    Public Function ReadConfig(ByRef session As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSession, ByVal ConfigurationSetUri As String, ByVal Key As String) As String
        Return PMSModule.ReadConfig(session, ConfigurationSetUri, Key)
    End Function

    ''' <summary>
    ''' This takes the concrete SmSession type, not the ISmSession interface the other wrappers use.
    ''' Callers must therefore pass that class.
    ''' </summary>
    Public Function CreateSequence(ByVal SmSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.SmSession, ByVal SequenceName As String) As String
        Return PMSModule.CreateSequence(SmSession, SequenceName)
    End Function

    ''' <summary>
    ''' The result is an Integer, not a Boolean. The value comes from PMSModule.IsLastRevision
    ''' unchanged.
    ''' </summary>
    Public Function IsLastRevision(ByRef smSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSession, ByVal rPMSObject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject, ByVal rFunctionName As String) As Integer
        Return PMSModule.IsLastRevision(smSession, rPMSObject, rFunctionName)
    End Function

    ''' <summary>
    ''' With no access modifier, a Function in a VB class is Public. This is reachable exactly like
    ''' the explicitly Public members.
    ''' </summary>
    Function IsLoginUserProjectCreator(ByRef SmSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSession) As Boolean
        Return PMSModule.IsLoginUserProjectCreator(SmSession)
    End Function

    Function IsLoginUserAdmin(ByRef SmSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSession) As Boolean
        Return PMSModule.IsLoginUserAdmin(SmSession)
    End Function

    'General: Setting Of WF LifeCicle
    Public Function Setting_WF_LC(ByRef SmSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSession, ByRef SingleObject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject, ByRef Behavior As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmBehavior, ByRef SessionUtil As SmarTeam.Std.Interop.SmarTeam.SmUtil.ISmSessionUtil, ByRef TaskRecord As SmarTeam.Std.Interop.SmarTeam.SmRecList.ISmRecord) As Integer
        Return PMSModule.Setting_WF_LC(SmSession, SingleObject, Behavior, SessionUtil, TaskRecord)
    End Function

    'General: Remove All Records Belonged To Current User And Begin With Internal TempTableET
    Public Sub Remove_Temp_Record(ByRef SmSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSession)
        PMSModule.Remove_Temp_Record(SmSession)
    End Sub

    'General: Update Line In sp9propweb
    Public Function PropagationWeb(ByRef SmSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSession, ByVal CurObject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject, ByVal TaskClassId As Integer, ByRef sb As System.Text.StringBuilder, ByRef UpdateCounter As Integer) As Integer
        ' sb and UpdateCounter are declared ByRef. The caller's own StringBuilder and counter
        ' variables are the ones handed to PMSModule.PropagationWeb.
        Return PMSModule.PropagationWeb(SmSession, CurObject, TaskClassId, sb, UpdateCounter)
    End Function

    'General: Retrieves the end date of a task object
    Public Function GetEndDate(ByRef SmSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSession, ByVal ObjectId As Long, ByVal StartDate As String, ByVal Duration As String) As String
        Return PMSModule.GetEndDate(SmSession, ObjectId, StartDate, Duration)
    End Function
    ''' <summary>
    ''' This overload takes typed DateTime and Single values. VB picks it over the String overload
    ''' above by the argument types at the call site.
    ''' </summary>
    Public Function GetEndDate(ByRef SmSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSession, ByVal ObjectId As Long, ByVal StartDate As DateTime, ByVal Duration As Single) As String
        Return PMSModule.GetEndDate(SmSession, ObjectId, StartDate, Duration)
    End Function
    ''' <summary>
    ''' It takes the same inputs as the DateTime/Single GetEndDate overload but returns a Double
    ''' instead of a String.
    ''' </summary>
    Public Function GetEndDateAsDouble(ByRef SmSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSession, ByVal ObjectId As Long, ByVal StartDate As DateTime, ByVal Duration As Single) As Double
        Return PMSModule.GetEndDateAsDouble(SmSession, ObjectId, StartDate, Duration)
    End Function

    'General: Retrieves the start date of a task object
    Function GetStartDateAsDouble(ByRef SmSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSession, ByVal ObjectId As Long, ByVal StartDate As DateTime, ByVal Duration As Single) As Double
        ' Like the end-date helpers, this takes a start date and a duration for the object.
        Return PMSModule.GetStartDateAsDouble(SmSession, ObjectId, StartDate, Duration)
    End Function

End Class
